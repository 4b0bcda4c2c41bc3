' Reads a single-connection control valve record from a legacy binary case into private fields and
' builds a framework control valve from them. For old-format export it refills the fields from a
' framework valve and writes them to XML. ReadObject must come before GetFrameworkObject, and
' Initialize before GetXML; both directions copy through the map in mMappingWithFrameworkValve by
' reflection. GetXML also fetches the valve's source data from the current scenario and appends it
' under the valve element.
Option Strict Off
Option Explicit On

Imports Flarenet.CaseXMLReader
Imports FnetEngine
Imports System.Reflection
Imports System.Xml.Linq
Imports FnetEngine.Utility

Namespace CaseReader

Public Class ControlValve
    Implements IOldFormatExportSupport
    Private mVersion As Integer
    Public Type As Long
    ''' <summary>
    ''' There is one connection slot, so ReadObject reads one name and index pair and ConName
    ''' accepts only index 0.
    ''' </summary>
    Private mConnections(0) As typeConn
    Private mName As String
    Private mLocation As String
    Private mDiameter As Double
    Private mRotation As Integer

    Private mlength As Double
    Private mElevation As Double
    Private mMaterial As Integer
    Private mRoughness As Double
    Private mNominal As String
    Private mSchedule As String
    Private mInternal As Double
    Private mThickness As Double
    Private mUseClass As Integer
    Private mKoffset As Double
    Private mKmultiply As Double

    ''' <summary>
    ''' GetField matches names case-sensitively, so the entry for mlength must keep its lowercase
    ''' spelling. The map has 14 rows in all.
    ''' </summary>
    Private mMappingWithFrameworkValve As String(,) = {{"mName", "Name"},
            {"mLocation", "Location"}, {"mDiameter", "FlangeDiameter"}, {"mlength", "Length"}, {"mElevation", "ElevationChange"},
            {"mMaterial", "Material"}, {"mRoughness", "Roughness"}, {"mNominal", "NominalDiameter"}, {"mSchedule", "Schedule"},
            {"mInternal", "InternalDiameter"}, {"mThickness", "Thickness"}, {"mUseClass", "UsePipeClass"},
            {"mKoffset", "KOffset"}, {"mKmultiply", "KMultiply"}}
    Dim x As Single
    Dim y As Single
    Dim tx As Single
    Dim ty As Single

    Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean

        mVersion = br.ReadLong

        Select Case mVersion
            ' Versions outside 1 to 4 read nothing past the version number.
            Case 1 To 4
                For i As Integer = 0 To mConnections.Length - 1
                    With mConnections(i)
                        .TempName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                        .Idx = br.ReadLong
                    End With
                Next
                mName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                mLocation = New String(br.ReadChars(30)).TrimEnd()
                mDiameter = br.ReadDouble
                ' Version 3 stores an extra integer here. It is read only to keep the following
                ' reads aligned and is then discarded.
                If mVersion = 3 Then
                    br.ReadInteger()
                End If

                ' Here the position block comes before the version 2 body data, so in a version 1
                ' record it ends the record.
                x = br.ReadSingle
                y = br.ReadSingle
                tx = br.ReadSingle
                ty = br.ReadSingle
                mRotation = br.ReadInteger
                ' Version 1 records stop after the rotation, and these fields stay at their type
                ' defaults of zero or Nothing.
                If mVersion >= 2 Then
                    mlength = br.ReadDouble
                    mElevation = br.ReadDouble
                    mMaterial = br.ReadInteger
                    mRoughness = br.ReadDouble
                    ' Nominal size and schedule keep all 20 characters, padding included, because
                    ' neither is trimmed before mapping or export.
                    mNominal = New String(br.ReadChars(20))
                    mSchedule = New String(br.ReadChars(20))
                    mInternal = br.ReadDouble
                    mThickness = br.ReadDouble
                    mUseClass = br.ReadInteger
                    mKoffset = br.ReadDouble
                    mKmultiply = br.ReadDouble
                End If
        End Select
    End Function


    Private Function SetObject(ByVal controlValve As FlarenetFramework.ControlValve) As Boolean
        ' The 14 rows give 28 / 2 - 1 = 13, so rows 0 to 13 are copied onto framework properties.
        For i As Integer = 0 To CInt(mMappingWithFrameworkValve.Length / 2 - 1)
            Dim fieldInfoThis As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkValve(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim propInfoFwk As PropertyInfo = controlValve.GetType().GetProperty(mMappingWithFrameworkValve(i, 1))
            Utility.SetObject(controlValve, fieldInfoThis.GetValue(Me), propInfoFwk)
        Next
        Utility.SetPositionInfoForUnitOperation(controlValve, x, y, tx, ty, mRotation, 15)
    End Function


    Public Function GetFrameworkObject() As UnitOperationBase
        Dim controlValve As FlarenetFramework.ControlValve = CType(objFactory.CreateUO(GetType(FlarenetFramework.ControlValve), Name), FlarenetFramework.ControlValve)
        SetObject(controlValve)
        Return controlValve
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property returning the connection name. Only index 0 is valid.
    ''' </summary>
    Default Public ReadOnly Property ConName(ByVal index As Integer) As String
        Get
            Return mConnections(index).TempName
        End Get
    End Property

    Public Sub Initialize(ByVal obj As BaseObject)
        Dim cv As FlarenetFramework.ControlValve = CType(obj, FlarenetFramework.ControlValve)
        XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkValve, Me, cv, New String() {})
        XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, cv)
    End Sub

    Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML
        Dim ControlValve As XElement = New XElement("ControlValve")
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
        ' Several XML tag names differ from the framework property names, such as
        ' FlangeInternalDiameter, MaterialCode, K1 and K2.
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("FlangeInternalDiameter", "Value", mDiameter))

        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("Length", "Value", mlength))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("ElevationChange", "Value", mElevation))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("MaterialCode", "Value", mMaterial))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("Roughness", "Value", mRoughness))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("InternalDiameter", "Value", mInternal))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("NominalDiameter", "Value", mNominal))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("Schedule", "Value", mSchedule))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("UsePipeClass", "Value", mUseClass))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("K1", "Value", mKoffset))
        ControlValve.Add(XMLExportUtility.GetElementWithAttribute("K2", "Value", mKmultiply))

        ' The framework valve is found by trimmed name, so a unit operation with that name must
        ' exist in the application. Its UID then selects the current scenario's source data.
        Dim unitOp As UnitOperationBase = FlarenetApplication.Instance.GetUnitOps().Find(Function(uo) uo.Name.Trim.Equals(mName.Trim))

        Dim fwkSourceData As FlarenetFramework.SourceData = FlarenetApplication.Instance.GetCurrentScenario().GetSourceData(unitOp.UID)
        Dim sd As SourceData = New SourceData()
        ' The framework source data is wrapped in a SourceData object. Its XML child elements are
        ' then copied flat under the valve element rather than nested.
        sd.Initialize(fwkSourceData)
        For Each e As XElement In sd.GetXML().Elements
            ControlValve.Add(e)
        Next

        ' Connections are written last, after the source data elements.
        XMLExportUtility.WriteConnectionXML(ControlValve, mConnections)
        Return ControlValve
    End Function

End Class
End Namespace
