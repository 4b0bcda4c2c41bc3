' Reads a two-ended flow bleed record from a legacy binary case and converts it to a framework
' flow bleed. For old-format XML export it refills the same fields from a framework object.
' ReadObject must come before GetFrameworkObject, and Initialize before GetXML. Both directions
' copy values by reflection through the field-to-property map in mMappingWithFrameworkBleed.
Option Strict Off
Option Explicit On

Imports Flarenet.CaseXMLReader
Imports FnetUtilities
Imports FnetEngine
Imports System.Reflection
Imports System.Xml.Linq

Namespace CaseReader

Public Class FlowBleed
    Implements IOldFormatExportSupport
    Private mVersion As Integer
    Public Type As Long
    ''' <summary>
    ''' There are two connection slots, index 0 and 1, and they are read in order at the start of
    ''' the record.
    ''' </summary>
    Private mConnections(1) As typeConn
    Private mName As String
    Private mLocation As String
    Private mIgnore As Integer
    Private mFlowMultiplier As Double
    Private mFlowOffset As Double
    Private mFlowMaximum As Double
    Private mFlowMinimum As Double
    Private mPresDrop As Double

    Private mRotation As Integer

    ''' <summary>
    ''' The map has eight rows. Framework names use Offtake where the fields use Flow, and the
    ''' private field names must match exactly for reflection to find them.
    ''' </summary>
    Private mMappingWithFrameworkBleed As String(,) = {{"mName", "Name"},
            {"mLocation", "Location"}, {"mIgnore", "Ignore"}, {"mFlowMultiplier", "OfftakeMultiplier"},
            {"mFlowOffset", "OfftakeOffset"}, {"mFlowMaximum", "OfftakeMaximum"}, {"mFlowMinimum", "OfftakeMinimum"},
            {"mPresDrop", "PressureDrop"}}
    Dim x As Single
    Dim y As Single
    Dim tx As Single
    Dim ty As Single

    Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean

        mVersion = br.ReadLong

        ' Only version 1 is read. Any other version leaves every field at its default and reads
        ' nothing more.
        Select Case mVersion
            Case 1
                For i As Integer = 0 To mConnections.Length - 1
                    With mConnections(i)
                        .TempName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                        .Idx = br.ReadLong
                    End With
                Next
                ' '#' characters are stripped from both ends of the name, as for connection names.
                mName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                mLocation = New String(br.ReadChars(30)).TrimEnd()
                mIgnore = br.ReadInteger
                ' Five doubles follow in fixed order: multiplier, offset, maximum, minimum, then
                ' pressure drop. GetXML writes them in a different order.
                mFlowMultiplier = br.ReadDouble
                mFlowOffset = br.ReadDouble
                mFlowMaximum = br.ReadDouble
                mFlowMinimum = br.ReadDouble
                mPresDrop = br.ReadDouble

                ' The position block comes last in the record, after all flow values.
                x = br.ReadSingle
                y = br.ReadSingle
                tx = br.ReadSingle
                ty = br.ReadSingle
                mRotation = br.ReadInteger

        End Select
    End Function

    Private Function SetObject(ByVal flowBleed As FlarenetFramework.FlowBleed) As Boolean
        ' The eight rows give 16 / 2 - 1 = 7, so rows 0 to 7 are copied.
        For i As Integer = 0 To CInt(mMappingWithFrameworkBleed.Length / 2 - 1)
            Dim fieldInfoThis As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkBleed(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim propInfoFwk As PropertyInfo = flowBleed.GetType().GetProperty(mMappingWithFrameworkBleed(i, 1))
            Utility.SetObject(flowBleed, fieldInfoThis.GetValue(Me), propInfoFwk)
        Next
        Utility.SetPositionInfoForUnitOperation(flowBleed, x, y, tx, ty, mRotation, 15)
    End Function


    Public Function GetFrameworkObject() As UnitOperationBase
        Dim flowBleed As FlarenetFramework.FlowBleed = CType(objFactory.CreateUO(GetType(FlarenetFramework.FlowBleed), Name), FlarenetFramework.FlowBleed)
        SetObject(flowBleed)
        Return flowBleed
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property. The valid indexes are 0 and 1.
    ''' </summary>
    Default Public ReadOnly Property ConName(ByVal index As Integer) As String
        Get
            Return mConnections(index).TempName
        End Get
    End Property


    Public Sub Initialize(ByVal obj As BaseObject)
        Dim flowBleed As FlarenetFramework.FlowBleed = CType(obj, FlarenetFramework.FlowBleed)
        ' The reverse copy fills the private fields from framework properties, then fills the two
        ' connection slots.
        XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkBleed, Me, flowBleed, New String() {})
        XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, flowBleed)
    End Sub

    Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML
        Dim FlowBleed As XElement = New XElement("FlowBleed")
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
        ' The tag name Ignored differs from the map's property name Ignore.
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("PressureDrop", "Value", mPresDrop))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("FlowOffset", "Value", mFlowOffset))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("FlowMultiplier", "Value", mFlowMultiplier))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("FlowMinimum", "Value", mFlowMinimum))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("FlowMaximum", "Value", mFlowMaximum))
        ' This class keeps no two-phase, swage, transition or isothermal values, so the export
        ' writes a fixed "0" for each of these four tags.
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseCorrection", "Value", "0"))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("SwageMethod", "Value", "0"))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("CompressibleTransition", "Value", "0"))
        FlowBleed.Add(XMLExportUtility.GetElementWithAttribute("IsothermalDP", "Value", "0"))
        ' Connections are appended after all value elements.
        XMLExportUtility.WriteConnectionXML(FlowBleed, mConnections)
        Return FlowBleed
    End Function
End Class
End Namespace
