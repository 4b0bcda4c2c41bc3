' Reads a two-ended connector record from a legacy binary case and turns it into a framework
' connector for import. It also rebuilds the same fields from a framework connector so they can be
' written as old-format XML. ReadObject fills the private fields in a fixed binary order, and
' GetFrameworkObject then copies them onto a new framework object through the name map in
' mMappingWithFrameworkSwage. For export, Initialize fills the fields back through that same map,
' and GetXML then serializes them.
Option Strict Off
Option Explicit On

Imports FnetEngine
Imports System.Reflection
Imports System.Xml.Linq

Namespace CaseReader

    Public Class Connector
        Implements IOldFormatExportSupport
        Private mVersion As Integer
        Public Type As Long
        ''' <summary>
        ''' There are two connection slots, index 0 and 1. ReadObject reads exactly this many name
        ''' and index pairs, so the array size is part of the binary layout.
        ''' </summary>
        Private mConnections(1) As typeConn
        Private mName As String
        Private mLocation As String
        Private mIgnore As Integer
        Private mAngle As Double
        Private mLossMethod As Integer
        Private mChokeMethod As Long
        Private mLength As Double
        Private mTwoPhase As Integer
        Private mIncomp As Integer
        Private mIncompTran As Double
        Private mIsothermal As Integer

        Private mRotation As Integer
        ''' <summary>
        ''' Each row pairs a private field of this class with a framework property. Both SetObject
        ''' and Initialize walk it, so a field renamed without updating its row makes GetField
        ''' return Nothing and the copy fail.
        ''' </summary>
        Private mMappingWithFrameworkSwage As String(,) = {{"mName", "Name"},
            {"mLocation", "Location"}, {"mIgnore", "Ignore"}, {"mAngle", "Angle"},
            {"mLossMethod", "FittingLossMethod"}, {"mChokeMethod", "ChokeMethod"}, {"mLength", "Length"},
            {"mTwoPhase", "TwoPhaseCorrection"}, {"mIncomp", "SwageMethod"},
            {"mIncompTran", "CompressibleTransition"}, {"mIsothermal", "IsothermalPressureDrop"}}
        Dim x As Single
        Dim y As Single
        Dim tx As Single
        Dim ty As Single

        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean

            mVersion = br.ReadLong

            ' Versions outside 1 to 3 read nothing past the version number and leave every field
            ' at its default.
            Select Case mVersion
                Case 1 To 3
                    For i As Integer = 0 To mConnections.Length - 1
                        With mConnections(i)
                            .TempName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                            .Idx = br.ReadLong
                        End With
                    Next
                    ' '#' characters are stripped from both ends of the name before the spaces are
                    ' trimmed.
                    mName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                    ' The location keeps any leading spaces; only the trailing padding of the
                    ' 30-character field is removed.
                    mLocation = New String(br.ReadChars(30)).TrimEnd()
                    mIgnore = br.ReadInteger
                    Dim Angle As Double = br.ReadDouble
                    ' The stored angle is in radians and is turned into degrees, so 1.5708 gives
                    ' about 90. The value -32767 is kept out of the conversion.
                    If Angle = -32767 Then
                        mAngle = -32767
                    Else
                        mAngle = Angle * 180 / Math.PI
                    End If
                    mLossMethod = br.ReadInteger
                    mChokeMethod = br.ReadLong
                    mLength = br.ReadDouble
                    ' Version 1 records lack these three values, so they keep these defaults.
                    ' Versions 2 and 3 read them next.
                    mTwoPhase = 0
                    mIncomp = 1
                    mIncompTran = 10
                    If mVersion >= 2 Then
                        mTwoPhase = br.ReadInteger
                        mIncomp = br.ReadInteger
                        mIncompTran = br.ReadDouble
                    End If
                    mIsothermal = 0
                    If mVersion >= 3 Then
                        mIsothermal = br.ReadInteger
                    End If

                    ' The position block follows all body data, so its offset shifts with the
                    ' version-dependent fields above.
                    x = br.ReadSingle
                    y = br.ReadSingle
                    tx = br.ReadSingle
                    ty = br.ReadSingle
                    mRotation = br.ReadInteger

            End Select


            ' This runs after the version switch. A stored loss method of 2 becomes 1, and the
            ' swage method, even its default of 1, becomes 4.
            If mLossMethod = 2 Then 'modify the mLossMethod and mIncomp to new correlation
                mLossMethod = 1
                mIncomp = 4
            End If

        End Function

        Private Function SetObject(ByVal connector As FlarenetFramework.Connector) As Boolean
            ' The bound uses the total element count of the two-column array. The 11 rows here
            ' give 22 / 2 - 1 = 10, so rows 0 to 10 are copied.
            For i As Integer = 0 To CInt(mMappingWithFrameworkSwage.Length / 2 - 1)
                Dim fieldInfoThis As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkSwage(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim propInfoFwk As PropertyInfo = connector.GetType().GetProperty(mMappingWithFrameworkSwage(i, 1))
                Utility.SetObject(connector, fieldInfoThis.GetValue(Me), propInfoFwk)
            Next
            ' Position is applied after the mapped properties, using the values ReadObject stored.
            Utility.SetPositionInfoForUnitOperation(connector, x, y, tx, ty, mRotation, 15)
        End Function

        Public Function GetFrameworkObject() As UnitOperationBase
            ' The factory creates the connector under the name read from the record, and SetObject
            ' then fills its properties and position.
            Dim connector As FlarenetFramework.Connector = CType(objFactory.CreateUO(GetType(FlarenetFramework.Connector), Name), FlarenetFramework.Connector)
            SetObject(connector)

            Return connector
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property returning a trimmed connection name. Only 0 and 1 are valid
        ''' indexes.
        ''' </summary>
        Default Public ReadOnly Property ConName(ByVal index As Integer) As String
            Get
                Return mConnections(index).TempName
            End Get
        End Property

        Public Sub Initialize(ByVal obj As BaseObject)
            Dim connector As FlarenetFramework.Connector = CType(obj, FlarenetFramework.Connector)
            ' Fills the private fields from the framework connector's properties through the same
            ' map, then fills the two connection slots.
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkSwage, Me, connector, New String() {})
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, connector)
        End Sub

        Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML
            Dim Connector As XElement = New XElement("Connector")
            Connector.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            ' Some tag names differ from the map's property names, such as Ignored for Ignore and
            ' IsothermalDP for IsothermalPressureDrop.
            Connector.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("Length", "Value", mLength))
            ' Degrees are converted back to radians for the old format, e.g. 90 becomes 1.5708.
            ' -32767 is written as it is.
            Connector.Add(XMLExportUtility.GetElementWithAttribute("Angle", "Value", If(mAngle = -32767, -32767.0, mAngle * Math.PI / 180)))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("FittingLossMethod", "Value", mLossMethod))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseCorrection", "Value", mTwoPhase))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("SwageMethod", "Value", mIncomp))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("CompressibleTransition", "Value", mIncompTran))
            Connector.Add(XMLExportUtility.GetElementWithAttribute("IsothermalDP", "Value", mIsothermal))

            XMLExportUtility.WriteConnectionXML(Connector, mConnections)
            Return Connector
        End Function
    End Class
End Namespace
