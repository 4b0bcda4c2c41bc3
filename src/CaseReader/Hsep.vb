' Reads a three-connection horizontal separator record from a legacy binary case, including an
' optional no-vapour composition, and builds a framework separator from it. For old-format export
' it refills the same fields from a framework separator and writes them as XML. ReadObject must
' run before GetFrameworkObject, and Initialize before GetXML. Plain values go through the
' reflection map in mMappingWithFrameworkHsep, while a Composition object handles the composition
' in both directions. The record spans seven versions, and each version-gated block must be read
' in order for later values to line up.
Option Strict Off
Option Explicit On

Imports FnetEngine
Imports FnetEngine.Utility
Imports System.Reflection
Imports System.Xml.Linq

Namespace CaseReader

    Public Class Hsep
        Implements IOldFormatExportSupport
        Private mVersion As Integer
        Public Type As Long
        ''' <summary>
        ''' There are three connection slots, index 0 to 2, read at the start of every record.
        ''' </summary>
        Private mConnections(2) As typeConn
        Private mName As String
        Private mLocation As String
        Private mIgnore As Integer
        Private mDiameter As Double
        Private mLiquidLevel As Double
        Private mChokeMethod As Long
        Private mLossMethod As Integer
        Private mCannotTear As Integer
        Private mTwoPhase As Integer
        Private mIncomp As Integer
        Private mIncompTran As Double
        Private mIsothermal As Integer
        ''' <summary>
        ''' This stays Nothing when the record is older than version 6 or its composition read
        ''' fails. In that case SetObject leaves the framework composition untouched.
        ''' </summary>
        Private mNoVaporComp As Composition
        Private mPartialBody As Integer

        Private mDesignLength As Double
        Private mDdrop As Double
        Private mDrainVol As Double
        Private mholduptime As Double
        Private mVsettling As Double
        Private mIsTear As Boolean
        Private mBalEnd As Long
        Private mTearEnd As Long

        Private mPresBody As Double
        Private mTempBody As Double
        Private mVelBody As Double
        Private mDenBody As Double

        Private mRotation As Integer
        ''' <summary>
        ''' The map has 25 rows. Every field named here must exist as a private instance field with
        ''' exactly this spelling, including mholduptime.
        ''' </summary>
        Private mMappingWithFrameworkHsep As String(,) = {{"mName", "Name"},
        {"mLocation", "Location"}, {"mIgnore", "Ignore"}, {"mDiameter", "Diameter"}, {"mLiquidLevel", "LiquidLevel"},
        {"mChokeMethod", "ChokeMethod"}, {"mLossMethod", "FittingLossMethod"}, {"mCannotTear", "CannotTear"},
        {"mTwoPhase", "TwoPhaseCorrection"}, {"mIncomp", "SwageMethod"},
        {"mIncompTran", "CompressibleTransition"}, {"mIsothermal", "IsothermalPressureDrop"},
         {"mPartialBody", "BodyDimension"},
         {"mDesignLength", "DesignLength"}, {"mDdrop", "Ddrop"}, {"mDrainVol", "DrainVol"}, {"mholduptime", "holduptime"},
         {"mVsettling", "Vsettling"}, {"mIsTear", "IsTear"}, {"mBalEnd", "BalEnd"}, {"mTearEnd", "TearEnd"},
         {"mPresBody", "PresBody"}, {"mTempBody", "TempBody"}, {"mVelBody", "VelBody"}, {"mDenBody", "DenBody"}}
        Dim x As Single
        Dim y As Single
        Dim tx As Single
        Dim ty As Single

        ''' <summary>
        ''' ncomp is only passed on to the composition read.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader, ByVal ncomp As Integer) As Boolean

            mVersion = br.ReadLong

            Select Case mVersion
                Case 1 To 7
                    For i As Integer = 0 To mConnections.Length - 1
                        With mConnections(i)
                            .TempName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                            .Idx = br.ReadLong
                        End With
                    Next
                    mName = New String(br.ReadChars(30)).Trim(CChar("#")).Trim
                    mLocation = New String(br.ReadChars(30)).TrimEnd()
                    mIgnore = br.ReadInteger
                    mDiameter = br.ReadDouble
                    mLiquidLevel = br.ReadDouble
                    mChokeMethod = br.ReadLong
                    mLossMethod = br.ReadInteger
                    ' Version 3 adds the cannot-tear flag, and older records leave it at 0.
                    If mVersion >= 3 Then
                        mCannotTear = br.ReadInteger
                    End If
                    ' These are the defaults for records before version 4, which lack this block
                    ' of four values.
                    mTwoPhase = 0
                    mIncomp = 1
                    mIncompTran = 10
                    mIsothermal = 0
                    If mVersion >= 4 Then
                        mTwoPhase = br.ReadInteger
                        mIncomp = br.ReadInteger
                        mIncompTran = br.ReadDouble
                        mIsothermal = br.ReadInteger
                    End If
                    mPartialBody = 0
                    If mVersion >= 5 Then
                        mPartialBody = br.ReadInteger
                    End If
                    mNoVaporComp = Nothing
                    ' A record of version 6 or later carries the composition here. If its read
                    ' returns False, the partly filled object is discarded.
                    If mVersion >= 6 Then
                        mNoVaporComp = New Composition()
                        If Not mNoVaporComp.ReadObject(br, 1, ncomp) Then
                            mNoVaporComp = Nothing
                        End If
                    End If


                    ' Initialize design variables.
                    mDesignLength = -32767
                    mDdrop = -32767
                    mDrainVol = -32767
                    mholduptime = -32767
                    mVsettling = -32767
                    ' Unlike the numeric design values set to -32767, the tear flag defaults to
                    ' True for records before version 7.
                    mIsTear = True
                    mBalEnd = -32767
                    mTearEnd = -32767

                    mPresBody = -32767
                    mTempBody = -32767
                    mVelBody = -32767
                    mDenBody = -32767

                    ' Version 7 adds twelve design and body values here, ahead of the position
                    ' block.
                    If mVersion >= 7 Then
                        mDesignLength = br.ReadDouble
                        mDdrop = br.ReadDouble
                        mDrainVol = br.ReadDouble
                        mholduptime = br.ReadDouble
                        mVsettling = br.ReadDouble
                        mIsTear = br.ReadBoolean
                        mBalEnd = br.ReadLong
                        mTearEnd = br.ReadLong
                        mPresBody = br.ReadDouble
                        mTempBody = br.ReadDouble
                        mVelBody = br.ReadDouble
                        mDenBody = br.ReadDouble
                    End If

                    ' The position follows all version-dependent body data, so its offset depends
                    ' on the version.
                    x = br.ReadSingle
                    y = br.ReadSingle
                    tx = br.ReadSingle
                    ty = br.ReadSingle
                    mRotation = br.ReadInteger
                    ' For version 2 and later this read replaces mBalEnd. A version 7 record
                    ' therefore keeps this value, not the one read in the design block, and
                    ' version 1 keeps -32767.
                    If mVersion >= 2 Then
                        mBalEnd = br.ReadLong
                    End If
            End Select
        End Function

        Private Function SetObject(ByVal horizontalSeparator As HorizontalSeparator) As Boolean
            ' The 25 rows give 50 / 2 - 1 = 24, so rows 0 to 24 are copied.
            For i As Integer = 0 To CInt(mMappingWithFrameworkHsep.Length / 2 - 1)
                Dim fieldInfoThis As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkHsep(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim propInfoFwk As PropertyInfo = horizontalSeparator.GetType().GetProperty(mMappingWithFrameworkHsep(i, 1))
                Utility.SetObject(horizontalSeparator, fieldInfoThis.GetValue(Me), propInfoFwk)
            Next
            ' When a composition was read, it is converted and stored in the framework object's
            ' private field m_NoVaporComposition by reflection, not through a property.
            If mNoVaporComp IsNot Nothing Then
                Dim fld As FieldInfo = horizontalSeparator.GetType().GetField("m_NoVaporComposition", BindingFlags.NonPublic Or BindingFlags.Instance)
                fld.SetValue(horizontalSeparator, mNoVaporComp.GetFrameworkObject("", ""))
            End If
            Utility.SetPositionInfoForUnitOperation(horizontalSeparator, x, y, tx, ty, mRotation, 15)
        End Function


        Public Function GetFrameworkObject() As UnitOperationBase
            Dim hsep As HorizontalSeparator = CType(objFactory.CreateUO(GetType(HorizontalSeparator), Name), HorizontalSeparator)
            SetObject(hsep)
            Return hsep
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property. The valid indexes are 0 to 2.
        ''' </summary>
        Default Public ReadOnly Property ConName(ByVal index As Integer) As String
            Get
                Return mConnections(index).TempName
            End Get
        End Property

        Public Sub Initialize(ByVal obj As BaseObject)
            Dim horizontalSeparator As HorizontalSeparator = CType(obj, HorizontalSeparator)
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkHsep, Me, horizontalSeparator, New String() {})
            ' A new Composition is always built here from the framework separator, so GetXML has
            ' one to read after Initialize even if ReadObject never set it.
            mNoVaporComp = New Composition()
            mNoVaporComp.Initialize(horizontalSeparator.NoVaporComposition)
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, horizontalSeparator)
        End Sub

        Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML
            Dim hsep As XElement = New XElement("HorizontalSeparator")
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            ' Some tag names differ from the map, such as Ignored and IsothermalDP. The choke
            ' method and cannot-tear values are not written.
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Diameter", "Value", mDiameter))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("LiquidLevel", "Value", mLiquidLevel))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("FittingLossMethod", "Value", mLossMethod))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("DesignLength", "Value", mDesignLength))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Ddrop", "Value", mDdrop))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("DrainVol", "Value", mDrainVol))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("holduptime", "Value", mholduptime))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("Vsettling", "Value", mVsettling))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("IsTear", "Value", mIsTear))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("BalEnd", "Value", mBalEnd))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("TearEnd", "Value", mTearEnd))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("PresBody", "Value", mPresBody))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("TempBody", "Value", mTempBody))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("VelBody", "Value", mVelBody))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("DenBody", "Value", mDenBody))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseCorrection", "Value", mTwoPhase))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("SwageMethod", "Value", mIncomp))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("CompressibleTransition", "Value", mIncompTran))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("IsothermalDP", "Value", mIsothermal))
            hsep.Add(XMLExportUtility.GetElementWithAttribute("BodyDimension", "Value", mPartialBody))
            ' The composition's child elements are added flat under the separator element, with
            ' the basis adjusted on the way.
            For Each e As XElement In mNoVaporComp.GetXML().Elements
                If e.Name.ToString().Trim().Equals("CompBasis") Then
                    'set vapour comp basis ... convert from 1's based to 0's based index
                    Dim basis As Integer = (Convert.ToInt32(e.Attribute("Value").Value) - 1)
                    e.Attribute("Value").Value = basis.ToString()
                End If
                hsep.Add(e)
            Next
            ' Connections are appended after the composition elements.
            XMLExportUtility.WriteConnectionXML(hsep, mConnections)
            Return hsep
        End Function
    End Class
End Namespace
