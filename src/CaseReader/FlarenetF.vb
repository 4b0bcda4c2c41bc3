Imports BelneLia.Flarenet.Common
Imports System.Runtime.InteropServices
Imports FlarenetFramework.ErrorRouting
Imports BelneLia.CompositeDoc


Namespace CaseReader
    ''' <summary>
    ''' Holds one component record read from a case file: identity, fluid type, formula and a fixed
    ''' set of numeric properties. ReadObject fills the fields from the stream. GetFrameworkObject
    ''' copies them onto a FlarenetFramework.Component through the name mapping built in the
    ''' constructor. Initialize and GetXML run the other way, filling the fields from a framework
    ''' object and writing them out as XML.
    ''' </summary>
    Public Class Component
        Implements IOldFormatExportSupport

        ''' <summary>
        ''' Version tag taken from the record; it decides which optional fields ReadObject consumes,
        ''' so it must be read before anything else.
        ''' </summary>
        Private mVersion As Integer
        Private mName As String
        Private mId As Long
        Private mCasn As String
        Private mItemType As Long
        Private mChemicalFormula As String
        Private mmolwt As Double
        Private mNbp As Double
        Private mStdDensity As Double
        Private mWatsonK As Double
        Private mpc As Double
        Private mTc As Double
        Private mVc As Double
        Private mVchar As Double
        Private mOmega As Double
        Private mOmegaSrk As Double
        Private mHa As Double
        Private mHb As Double
        Private mHc As Double
        Private mHd As Double
        Private mHe As Double
        Private mHf As Double
        Private mS As Double
        Private mViscA As Double
        Private mViscB As Double
        Private mHeatofCombustion As Double
        ''' <summary>
        ''' Not stored in the stream; ReadObject sets it only when the record's ID is -1.
        ''' </summary>
        Private mHypothetical As Boolean

        ''' <summary>
        ''' Each row pairs a private field name of this class with a property name on
        ''' FlarenetFramework.Component. The left strings must match the field names exactly,
        ''' because SetObject looks them up by reflection.
        ''' </summary>
        Private mMappingWithFrameworkComp(,) As String

        Public Sub New()
            ' There are 26 rows, so the array holds 52 strings. mVersion and mCasn's lookup source
            ' are not mapped, but mCasn and mHypothetical are, so they reach the framework object
            ' even though GetXML never writes them.
            mMappingWithFrameworkComp = New String(,) {{"mName", "Name"}, {"mId", "ID"}, {"mCasn", "CASN"}, {"mItemType", "Type"}, {"mChemicalFormula", "Formula"}, {"mmolwt", "MolWt"}, {"mNbp", "NBP"}, {"mStdDensity", "StdDensity"}, {"mWatsonK", "WatsonK"}, {"mpc", "Pc"}, {"mTc", "Tc"}, {"mVc", "Vc"}, {"mVchar", "Vchar"}, {"mOmega", "Omega"}, {"mOmegaSrk", "OmegaSRK"}, {"mHa", "Ha"}, {"mHb", "Hb"}, {"mHc", "Hc"}, {"mHd", "Hd"}, {"mHe", "He"}, {"mHf", "Hf"}, {"mS", "S"}, {"mViscA", "ViscA"}, {"mViscB", "ViscB"}, {"mHeatofCombustion", "HeatOfCombustion"}, {"mHypothetical", "Hypothetical"}}
        End Sub

        ''' <summary>
        ''' Reads one component record in its fixed order: name, ID, type, optional formula, 19
        ''' doubles, optional heat of combustion. Any version other than 1 or 2 consumes only the
        ''' version value and leaves every other field at its default.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong

            Select Case mVersion
                Case 1, 2
                    ' The name is a fixed 30-character slot, so surrounding whitespace padding is
                    ' trimmed before the empty check below.
                    mName = New String(br.ReadChars(30)).Trim
                    ' A blank slot still yields a usable name, so the progress message and later
                    ' lookups never see an empty string.
                    If String.IsNullOrEmpty(mName) Then mName = "NamelessComponent"
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {FnetResources.Resources.Status_Loading, "Component", mName})
                    mId = br.ReadLong
                    ' An ID of -1 marks the component as hypothetical. The same -1 is still passed
                    ' to the CASN lookup at the end.
                    If mId = -1 Then
                        mHypothetical = True
                    End If
                    Dim _fluidtype As Common.en_FluidType
                    ' The type comes from an 8-character text slot converted to en_FluidType. If
                    ' the conversion fails, the stored code falls back to 1.
                    If Common.ConvertStringToEnum(Of Common.en_FluidType)(New String(br.ReadChars(8)), _fluidtype) Then
                        mItemType = _fluidtype
                    Else
                        mItemType = 1 'Invalid or unknown input.
                    End If

                    mChemicalFormula = String.Empty
                    ' Only version 2 records carry the 30-character formula slot. It is kept
                    ' untrimmed, so its padding reaches the framework object and the XML.
                    If mVersion >= 2 Then
                        mChemicalFormula = New String(br.ReadChars(30))
                    End If
                    ' These 19 doubles have no version checks, so their order here must match the
                    ' stream layout for both versions.
                    mmolwt = br.ReadDouble
                    mNbp = br.ReadDouble
                    mStdDensity = br.ReadDouble
                    mWatsonK = br.ReadDouble
                    mpc = br.ReadDouble
                    mTc = br.ReadDouble
                    mVc = br.ReadDouble
                    mVchar = br.ReadDouble
                    mOmega = br.ReadDouble
                    mOmegaSrk = br.ReadDouble
                    mHa = br.ReadDouble
                    mHb = br.ReadDouble
                    mHc = br.ReadDouble
                    mHd = br.ReadDouble
                    mHe = br.ReadDouble
                    mHf = br.ReadDouble
                    mS = br.ReadDouble
                    mViscA = br.ReadDouble
                    mViscB = br.ReadDouble
                    ' Version 1 records have no heat-of-combustion value, so -32767 is what
                    ' remains. For a version 2 record, the value read next replaces it.
                    mHeatofCombustion = -32767
                    If mVersion >= 2 Then
                        mHeatofCombustion = br.ReadDouble
                    End If
                    ' The CAS number is not in the stream. It is looked up from the property bank
                    ' by the ID just read, so it depends on mId being set first.
                    mCasn = DataServices.nativePropertyBank.CASNById(CInt(mId))
            End Select
            Return retValue
        End Function

        ''' <summary>
        ''' Copies each mapped field onto the matching property of Comp. Every row does a field
        ''' lookup on this class, a property lookup on Comp's runtime type, and a value transfer
        ''' through Utility.SetObject.
        ''' </summary>
        Private Function SetObject(ByVal Comp As FlarenetFramework.Component) As Boolean
            Dim retValue As Boolean
            Dim countFields As Integer
            Dim objField As Reflection.FieldInfo
            Dim objProperty As Reflection.PropertyInfo

            ' Length counts every element of the two-dimensional table. For example, 52 / 2 - 1 =
            ' 25 gives row indices 0 to 25.
            For countFields = 0 To (mMappingWithFrameworkComp.Length / 2 - 1)
                ' If a field name in the table is misspelled, GetField returns Nothing and the
                ' GetValue call below raises a NullReferenceException.
                objField = GetType(Component).GetField(mMappingWithFrameworkComp(countFields, 0), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                objProperty = Comp.GetType.GetProperty(mMappingWithFrameworkComp(countFields, 1))
                Utility.SetObject(Comp, objField.GetValue(Me), objProperty)
            Next
            Return retValue
        End Function

        ''' <summary>
        ''' Builds a new framework component and fills it from the fields. ReadObject or Initialize
        ''' must run first, or the default values are what get copied.
        ''' </summary>
        Public Function GetFrameworkObject() As FlarenetFramework.Component
            Dim retValue As New FlarenetFramework.Component
            SetObject(retValue)
            Return retValue
        End Function

#Region "Implementation of IOldFormatExportSupport"
        ''' <summary>
        ''' Uses the same mapping table in the direction opposite to SetObject, handing it to
        ''' XMLExportUtility together with this instance and the framework component.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)
            Dim Comp As FlarenetFramework.Component = CType(obj, FlarenetFramework.Component)
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkComp, Me, Comp)
        End Sub

        ''' <summary>
        ''' Writes one child element per property, each holding its value in a Value attribute. The
        ''' numeric type code is turned back into its en_FluidType name. mCasn and mHypothetical are
        ''' not written.
        ''' </summary>
        Public Function GetXML() As System.Xml.Linq.XElement Implements IOldFormatExportSupport.GetXML
            Dim retElem As New System.Xml.Linq.XElement("Component")
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ID", "Value", mId))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Formula", "Value", mChemicalFormula))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Type", "Value", CType(mItemType, Common.en_FluidType).ToString))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("MolWt", "Value", mmolwt))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("StdDensity", "Value", mStdDensity))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("NBP", "Value", mNbp))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("WatsonK", "Value", mWatsonK))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Pc", "Value", mpc))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Tc", "Value", mTc))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Vc", "Value", mVc))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Vchar", "Value", mVchar))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Omega", "Value", mOmega))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("OmegaSRK", "Value", mOmegaSrk))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Ha", "Value", mHa))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Hb", "Value", mHb))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Hc", "Value", mHc))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Hd", "Value", mHd))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("He", "Value", mHe))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Hf", "Value", mHf))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("S", "Value", mS))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ViscA", "Value", mViscA))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ViscB", "Value", mViscB))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("HeatOfCombustion", "Value", mHeatofCombustion))
            Return retElem
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Holds a square matrix of doubles read from the stream and resized to fit the current
    ''' component count.
    ''' </summary>
    Public Class Kij
        Private mVersion As Integer
        ''' <summary>
        ''' 1-based in use: ReDim with upper bound n gives indices 0 to n, and only 1 to n are
        ''' filled.
        ''' </summary>
        Private mData(,) As Double
        Private mProp As Long
        Private mSubType As Long
        Private mSize As Long
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the header values and then mSize × mSize doubles in row-major order. compCount is
        ''' the size the caller expects. A size of 0 reads no matrix and leaves mData as Nothing.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader, ByVal compCount As Long) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong
            Select Case mVersion
                Case 1
                    mProp = br.ReadLong
                    mSubType = br.ReadLong
                    mSize = br.ReadLong
                    ' This branch handles a stored size that differs from the expected component
                    ' count. Every stored value is still read to keep the stream position correct,
                    ' but only cells inside compCount × compCount are kept. For example, with
                    ' mSize 5 and compCount 3, 25 doubles are read, 9 are stored, and mSize
                    ' becomes 3. With mSize 2 and compCount 3, the third row and third column stay
                    ' 0.
                    If mSize <> compCount And mSize <> 0 Then
                        ReDim mData(compCount, compCount)
                        For iIndexR As Long = 1 To mSize
                            For iIndexC As Long = 1 To mSize
                                Dim val As Double = br.ReadDouble
                                If iIndexR <= compCount And iIndexC <= compCount Then
                                    mData(iIndexR, iIndexC) = val
                                End If
                            Next
                        Next
                        ' After this, mSize reflects the matrix that is kept, not the one that was
                        ' read.
                        mSize = compCount
                    ElseIf mSize <> 0 Then
                        ReDim mData(mSize, mSize)
                        For iIndexR As Long = 1 To mSize
                            For iIndexC As Long = 1 To mSize
                                mData(iIndexR, iIndexC) = br.ReadDouble
                            Next
                        Next
                    End If

            End Select
            Return retValue
        End Function
        ''' <summary>
        ''' Returns the internal array itself, not a copy, so callers share and can change it.
        ''' </summary>
        Public Function getData() As Double(,)
            Return mData
        End Function
    End Class


    ''' <summary>
    ''' List of Pipe objects
    ''' </summary>
    Public Class Pipes
        ''' <summary>
        ''' Version tag of the list record; only version 1 reads pipes.
        ''' </summary>
        Private mVersion As Integer
        Private mCount As Long
        ''' <summary>
        ''' Pipes in stream order, each already read in full.
        ''' </summary>
        Public gn As New List(Of Pipe)
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reads a count and then that many consecutive pipe records. Each Pipe.ReadObject has to
        ''' consume its own record completely, or the next pipe starts at the wrong place.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong
            Select Case mVersion
                Case 1
                    mCount = br.ReadLong
                    Dim objPipe As Pipe
                    For iIndex As Integer = 1 To mCount
                        objPipe = New Pipe
                        objPipe.ReadObject(br)
                        Me.gn.Add(objPipe)
                    Next
            End Select
            Return retValue
        End Function
    End Class


    ''' <summary>
    ''' Holds one pipe record: geometry, material, heat-transfer settings, calculation methods, two
    ''' connection names, a list of fittings and a drawing position. ReadObject fills it from the
    ''' stream. GetFrameworkObject creates a framework pipe through objFactory and copies the mapped
    ''' fields, fittings and position onto it. Initialize and GetXML go the other way, building the
    ''' fields and the XML export from a framework pipe.
    ''' </summary>
    Public Class Pipe
        Implements IOldFormatExportSupport

        Private mVersion As Integer
        Private mName As String
        Private mAmbientTemperature As Double
        Private mDamperProperties As Double
        Private mDuty As Double
        Private mElements As Integer
        Private mElevation As Double
        Private mFrictionFactor As Long
        Private mHeatTransfer As Integer
        Private mElementsForQ As Integer
        Private mExternalMedium As Integer
        Private mRadiativeExternal As Integer
        Private mHorizontal As Long
        Private mIgnore As Integer
        Private mInclined As Long
        Private mInsName As String
        Private mInsThickness As Double
        Private mInsConductivity As Double
        Private mInternal As Double
        Private mKlocked As Boolean
        Private mKmultiply As Double
        Private mKoffset As Double
        Private mKusing As Integer
        Private mlength As Double
        Private mLmultiply As Double
        Private mLocation As String
        Private mMaterial As Integer
        Private mNominal As String
        Private mOutletTemp As Double
        Private mRotation As Integer
        Private mRoughness As Double
        Private mThermalCond As Double
        Private mSchedule As String
        Private mSizeMe As Integer
        Private mTailPipe As Integer
        Private mThickness As Double
        Private mUseClass As Integer
        Private mVertical As Long
        Private mIgnoreHeadRecovery As Integer
        Private mWindSpeed As Double
        Private mEmissivity As Double
        Private mVleMethod As Long
        Private mCalcStatus As Integer
        ''' <summary>
        ''' An upper bound of 1 gives two slots, indices 0 and 1. ReadObject reads a name and an
        ''' index into each slot, and ConName exposes the names by position.
        ''' </summary>
        Private mConnections(1) As typeConn
        Private mFittingCount As Integer
        Private mFittings As New List(Of Fitting)
        ''' <summary>
        ''' Field-to-property name pairs used by SetObject and Initialize. mRotation, the fittings,
        ''' the connections and the drawing coordinates are not in the table and are handled
        ''' separately.
        ''' </summary>
        Private mMappingWithFrameworkPipe(,) As String
        ''' <summary>
        ''' x, y, tx and ty are the last four values of the record and are passed along with
        ''' mRotation when the framework pipe is positioned.
        ''' </summary>
        Private x As Single
        Private y As Single
        Private tx As Single
        Private ty As Single
        Public Sub New()
            mMappingWithFrameworkPipe = New String(,) {{"mName", "Name"}, {"mAmbientTemperature", "Temperature"}, {"mDamperProperties", "DampingFactor"}, {"mDuty", "Duty"}, {"mElements", "Elements"}, {"mElevation", "ElevationChange"}, {"mFrictionFactor", "FrictionFactorMethod"}, {"mHeatTransfer", "HeatTransferEnabled"}, {"mElementsForQ", "MultipleElementCalculation"}, {"mExternalMedium", "ExternalMedium"}, {"mRadiativeExternal", "ExternalRadiativeHTC"}, {"mHorizontal", "HorizontalPipes"}, {"mIgnore", "Ignore"}, {"mInclined", "InclinedPipes"}, {"mInsName", "InsulationName"}, {"mInsThickness", "Thickness"}, {"mInsConductivity", "InsulationThermalConductivity"}, {"mInternal", "InternalDiameter"}, {"mKlocked", "Klocked"}, {"mKmultiply", "FittingsLossMultiply"}, {"mKoffset", "FittingsLossOffset"}, {"mKusing", "Kusing"}, {"mlength", "Length"}, {"mLmultiply", "LengthMultiplier"}, {"mLocation", "Location"}, {"mMaterial", "Material"}, {"mNominal", "NominalDiameter"}, {"mOutletTemp", "OutletTemperatureSpecification"}, {"mRoughness", "Roughness"}, {"mThermalCond", "ThermalConductivity"}, {"mSchedule", "Schedule"}, {"mSizeMe", "Sizeable"}, {"mTailPipe", "Tailpipe"}, {"mThickness", "WallThickness"}, {"mUseClass", "UsePipeClass"}, {"mVertical", "VerticalPipes"}, {"mIgnoreHeadRecovery", "StaticHeadContribution"}, {"mWindSpeed", "WindVelocity"}, {"mEmissivity", "Emissivity"}, {"mVleMethod", "VLEMethod"}, {"mCalcStatus", "CalcStatus"}}
        End Sub

        ''' <summary>
        ''' Accepts versions 1 to 7. Newer versions add fields at fixed places in the stream, so
        ''' each optional read below must stay in its current position. Any other version consumes
        ''' only the version value.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong

            Select Case mVersion
                Case 1 To 7
                    ' The name slot is 30 characters. Leading and trailing '#' characters are
                    ' stripped first, then whitespace.
                    mName = New String(br.ReadChars(30)).Trim("#".ToCharArray).Trim
                    BackgroundWorkerMessageTransmitter.SendMessage(New String() {FnetResources.Resources.Status_Loading, "Pipe", mName})
                    mAmbientTemperature = br.ReadDouble
                    mDamperProperties = br.ReadDouble
                    mDuty = br.ReadDouble
                    mElements = br.ReadInteger
                    mElevation = br.ReadDouble
                    mFrictionFactor = br.ReadLong
                    mHeatTransfer = br.ReadInteger
                    ' The three optional integers appear in the stream in this order, whatever
                    ' version introduced each one. For example, a version 5 record skips the first
                    ' two and reads only the radiative value. Each missing one defaults to 0.
                    mElementsForQ = 0
                    If mVersion >= 6 Then
                        mElementsForQ = br.ReadInteger
                    End If
                    mExternalMedium = 0
                    If mVersion >= 7 Then
                        mExternalMedium = br.ReadInteger
                    End If

                    mRadiativeExternal = 0
                    If mVersion >= 4 Then
                        mRadiativeExternal = br.ReadInteger
                    End If

                    mHorizontal = br.ReadLong
                    mIgnore = br.ReadInteger
                    mInclined = br.ReadLong
                    ' Unlike the location and nominal slots, the insulation name keeps its
                    ' trailing padding.
                    mInsName = New String(br.ReadChars(30))
                    mInsThickness = br.ReadDouble
                    mInsConductivity = br.ReadDouble
                    mInternal = br.ReadDouble
                    mKlocked = br.ReadBoolean

                    mKmultiply = br.ReadDouble
                    mKoffset = br.ReadDouble
                    mKusing = br.ReadInteger
                    mlength = br.ReadDouble
                    mLmultiply = br.ReadDouble
                    mLocation = New String(br.ReadChars(30)).TrimEnd
                    mMaterial = br.ReadInteger
                    mNominal = New String(br.ReadChars(20)).TrimEnd
                    mOutletTemp = br.ReadDouble
                    mRotation = br.ReadInteger
                    mRoughness = br.ReadDouble
                    ' Version 1 records have no thermal-conductivity value, so one is chosen by
                    ' material code: 0 gives 51.91 and any other code gives 16.29.
                    If mVersion >= 2 Then
                        mThermalCond = br.ReadDouble
                    Else
                        'No MaterialType structure in old version. Use default values.
                        If mMaterial = 0 Then
                            mThermalCond = 51.91
                        Else
                            mThermalCond = 16.29
                        End If
                    End If
                    mSchedule = RTrim(New String(br.ReadChars(20)))
                    mSizeMe = br.ReadInteger
                    mTailPipe = br.ReadInteger
                    mThickness = br.ReadDouble
                    ' A negative stored wall thickness is clamped to 0 before it reaches the
                    ' framework pipe or the XML.
                    If mThickness < 0 Then
                        mThickness = 0
                    End If
                    mUseClass = br.ReadInteger
                    mVertical = br.ReadLong
                    ' Records before version 3 lack this integer, and records before version 5
                    ' lack emissivity. Those get 0 and 1.0 respectively.
                    If mVersion >= 3 Then
                        mIgnoreHeadRecovery = br.ReadInteger
                    Else
                        mIgnoreHeadRecovery = 0
                    End If
                    mWindSpeed = br.ReadDouble
                    If mVersion >= 5 Then
                        mEmissivity = br.ReadDouble
                    Else
                        mEmissivity = 1.0
                    End If
                    mVleMethod = br.ReadLong
                    mCalcStatus = br.ReadInteger

                    ' Reads two connection entries, each a 30-character name cleaned the same way
                    ' as the pipe name followed by an index value.
                    For index As Integer = 0 To mConnections.Length - 1 Step 1
                        With mConnections(index)
                            .TempName = New String(br.ReadChars(30)).Trim("#".ToCharArray).Trim
                            .Idx = br.ReadLong
                        End With
                    Next
                    ' The fitting count is followed directly by that many fitting records, and
                    ' only after them come the four position values.
                    mFittingCount = br.ReadLong()
                    For i As Integer = 1 To mFittingCount
                        Dim ft As New Fitting
                        ft.ReadObject(br)
                        mFittings.Add(ft)
                    Next
                    x = br.ReadSingle()
                    y = br.ReadSingle()
                    tx = br.ReadSingle()
                    ty = br.ReadSingle()
            End Select
            Return retValue
        End Function

        ''' <summary>
        ''' Copies the mapped fields onto the framework pipe, then appends one framework fitting per
        ''' stored fitting, then sets its icon position from x, y, tx, ty and mRotation.
        ''' </summary>
        Private Function SetObject(ByVal Pipe As FlarenetFramework.Pipe) As Boolean
            Dim retValue As Boolean
            Dim countFields As Integer
            Dim objField As Reflection.FieldInfo
            Dim objProperty As Reflection.PropertyInfo

            For countFields = 0 To (mMappingWithFrameworkPipe.Length / 2 - 1)
                ' GetType(Pipe) refers to this class, not to the parameter named Pipe, so the
                ' field lookup runs against this class's private fields.
                objField = GetType(Pipe).GetField(mMappingWithFrameworkPipe(countFields, 0), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                objProperty = Pipe.GetType.GetProperty(mMappingWithFrameworkPipe(countFields, 1))
                Utility.SetObject(Pipe, objField.GetValue(Me), objProperty)
            Next
            For Each objFit As Fitting In mFittings
                ' Each fitting is built with the target pipe passed in, so it is created against
                ' that pipe before being added to its Fittings list.
                Pipe.Fittings.Add(objFit.GetFrameworkObject(Pipe))
            Next
            Utility.SetPositionInfoForUnitOperation(Pipe, x, y, tx, ty, mRotation, ImageGroup.eIconGroup.cFtGeneral)
            Return retValue
        End Function

        ''' <summary>
        ''' The factory receives the name read from the stream, so ReadObject or Initialize must run
        ''' before this.
        ''' </summary>
        Public Function GetFrameworkObject() As UnitOperationBase
            Dim retValue As FlarenetFramework.Pipe = CType(objFactory.CreateUO(GetType(FlarenetFramework.Pipe), Name), FlarenetFramework.Pipe)
            SetObject(retValue)
            Return retValue
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        ''' <summary>
        ''' Default property: index 0 or 1 returns the stored connection name. Any other index
        ''' raises IndexOutOfRangeException from the two-slot array.
        ''' </summary>
        Default Public ReadOnly Property ConName(ByVal index As Integer) As String
            Get
                Return mConnections(index).TempName
            End Get
        End Property

#Region "Implementation of IOldFormatExportSupport"

        ''' <summary>
        ''' Fills the mapped fields from a framework pipe, then wraps each of its fittings in a new
        ''' Fitting and appends it. Calling this twice on the same instance appends the fittings
        ''' twice. The connections are taken from the framework pipe last.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)
            Dim Pie As FlarenetFramework.Pipe = DirectCast(obj, FlarenetFramework.Pipe)
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkPipe, Me, Pie)
            For Each objFit As FlarenetFramework.Fitting In Pie.Fittings
                Dim fit As New Fitting
                fit.Initialize(objFit)
                Me.mFittings.Add(fit)
            Next
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, Pie)
        End Sub

        Public Function GetXML() As System.Xml.Linq.XElement Implements IOldFormatExportSupport.GetXML
            Dim retElem As New System.Xml.Linq.XElement("Pipe")
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("TailPipe", "Value", mTailPipe))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Length", "Value", mlength))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ElevationChange", "Value", mElevation))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("MaterialCode", "Value", mMaterial))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Roughness", "Value", mRoughness))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ThermalCond", "Value", mThermalCond))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("InternalDiameter", "Value", mInternal))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("NominalDiameter", "Value", mNominal))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("WallThickness", "Value", mThickness))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Schedule", "Value", mSchedule))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("UsePipeClass", "Value", mUseClass))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Sizeable", "Value", mSizeMe))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("LengthMultiplier", "Value", mLmultiply))
            ' K1 comes from the offset field and K2 from the multiplier field, the reverse of the
            ' order in which they are declared.
            retElem.Add(XMLExportUtility.GetElementWithAttribute("K1", "Value", mKoffset))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("K2", "Value", mKmultiply))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Ambient", "Value", mAmbientTemperature))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("WindSpeed", "Value", mWindSpeed))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("emissivity", "Value", mEmissivity))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("HeatTransfer", "Value", mHeatTransfer))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("MultiElementHeatTransfer", "Value", mElementsForQ))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("ExternalMedium", "Value", mExternalMedium))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("RadiativeExternal", "Value", mRadiativeExternal))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("OutletTemp", "Value", mOutletTemp))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("Duty", "Value", mDuty))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("InsulationName", "Value", mInsName))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("InsulationThickness", "Value", mInsThickness))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("InsulationConductivity", "Value", mInsConductivity))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("VLEMethod", "Value", mVleMethod))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("HorizontalPipeMethod", "Value", mHorizontal))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("InclinedPipeMethod", "Value", mInclined))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("VerticalPipeMethod", "Value", mVertical))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("IgnoreHeadRecovery", "Value", mIgnoreHeadRecovery))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("FrictionFactorMethod", "Value", mFrictionFactor))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseElements", "Value", mElements))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("DampingFactor", "Value", mDamperProperties))
            ' The fittings are flattened into numbered sibling elements instead of nested ones.
            ' For example, the second fitting yields FittingDesc2, KOffset2 and KMultiplier2. The
            ' count here lets a reader know how many numbered groups follow.
            retElem.Add(XMLExportUtility.GetElementWithAttribute("FittingsCount", "Value", Me.mFittings.Count))

            For index As Integer = 0 To Me.mFittings.Count - 1
                Dim elem As System.Xml.Linq.XElement = Me.mFittings(index).GetXML
                ' Each fitting's own XML is built and then its Value attributes are copied out, so
                ' the element names in Fitting.GetXML must stay FittingDesc, KOffset and
                ' KMultiplier.
                retElem.Add(XMLExportUtility.GetElementWithAttribute("FittingDesc" & (index + 1).ToString, "Value", elem.Element("FittingDesc").Attribute("Value").Value))
                retElem.Add(XMLExportUtility.GetElementWithAttribute("KOffset" & (index + 1).ToString, "Value", elem.Element("KOffset").Attribute("Value").Value))
                retElem.Add(XMLExportUtility.GetElementWithAttribute("KMultiplier" & (index + 1).ToString, "Value", elem.Element("KMultiplier").Attribute("Value").Value))
            Next
            XMLExportUtility.WriteConnectionXML(retElem, mConnections)
            Return retElem
        End Function

#End Region
    End Class

    ''' <summary>
    ''' Holds one pipe fitting, made of a description and two loss coefficients. It is read from the
    ''' stream, converted to a framework fitting attached to a pipe, or filled from one for XML
    ''' export.
    ''' </summary>
    Public Class Fitting
        Implements IOldFormatExportSupport

        Private mVersion As Integer
        Private mDescription As String
        Private mKoffset As Double
        Private mKmultiplier As Double
        Private mMappingWithFrameworkFitting(,) As String
        Public Sub New()
            ' The right-hand names are framework property names and must be spelled exactly as the
            ' framework defines them, since they are resolved by reflection.
            mMappingWithFrameworkFitting = New String(,) {{"mDescription", "ItemName"}, {"mKoffset", "KOffset"}, {"mKmultiplier", "KMultipler"}}
        End Sub

        ''' <summary>
        ''' Versions 0 and 1 share one layout: a 50-character description followed by two doubles.
        ''' The description is kept with its padding.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong

            Select Case mVersion
                Case 0 To 1
                    mDescription = New String(br.ReadChars(50))
                    mKoffset = br.ReadDouble
                    mKmultiplier = br.ReadDouble
            End Select
            Return retValue
        End Function

        Private Function SetObject(ByVal Fit As FlarenetFramework.Fitting) As Boolean
            Dim retValue As Boolean
            Dim countFields As Integer
            Dim objField As Reflection.FieldInfo
            Dim objProperty As Reflection.PropertyInfo

            ' Three rows: 6 / 2 - 1 = 2 gives indices 0 to 2.
            For countFields = 0 To (mMappingWithFrameworkFitting.Length / 2 - 1)
                objField = GetType(Fitting).GetField(mMappingWithFrameworkFitting(countFields, 0), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                objProperty = Fit.GetType.GetProperty(mMappingWithFrameworkFitting(countFields, 1))
                Utility.SetObject(Fit, objField.GetValue(Me), objProperty)
            Next
            Return retValue
        End Function

        ''' <summary>
        ''' The description is given to the constructor and is also mapped to ItemName, so SetObject
        ''' writes the same value again.
        ''' </summary>
        Public Function GetFrameworkObject(ByVal pipe As FlarenetFramework.Pipe) As FlarenetFramework.Fitting
            Dim retValue As New FlarenetFramework.Fitting(pipe, Me.mDescription)
            SetObject(retValue)
            Return retValue
        End Function

#Region "Implementation of IOldFormatExportSupport"
        ''' <summary>
        ''' Reads the three mapped properties back from a framework fitting.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)
            Dim Fit As FlarenetFramework.Fitting = DirectCast(obj, FlarenetFramework.Fitting)
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkFitting, Me, Fit)
        End Sub

        Public Function GetXML() As System.Xml.Linq.XElement Implements IOldFormatExportSupport.GetXML
            Dim retElem As New System.Xml.Linq.XElement("Fitting")
            retElem.Add(XMLExportUtility.GetElementWithAttribute("FittingDesc", "Value", mDescription))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("KOffset", "Value", mKoffset))
            retElem.Add(XMLExportUtility.GetElementWithAttribute("KMultiplier", "Value", mKmultiplier))
            Return retElem
        End Function

#End Region
    End Class

    ''' <summary>
    ''' Reads every node record of a case. Each record is prefixed by a type code that selects which
    ''' node class reads the rest.
    ''' </summary>
    Public Class Nodes
        Private mVersion As Integer
        Private mCount As Long
        Private mType As Long
        ''' <summary>
        ''' Typed as Object because it holds instances of several unrelated node classes. Callers
        ''' must test the runtime type of each entry.
        ''' </summary>
        Public go As New List(Of Object)
        Public Sub New()
        End Sub
        ''' <summary>
        ''' ncomp is the component count, passed only to the separator readers, which need it to
        ''' read their component-sized data.
        ''' </summary>
        Public Function ReadObject(ByVal br As VB6BinaryReader, ByVal ncomp As Integer) As Boolean
            Dim retValue As Boolean
            mVersion = br.ReadLong
            Select Case (mVersion)
                Case 1
                    mCount = br.ReadLong
                    ' Sends a progress message such as "3 / 10" before each node is read.
                    For iIndex As Integer = 1 To mCount
                        BackgroundWorkerMessageTransmitter.SendMessage(New String() {FnetResources.Resources.Status_Loading, "Nodes", String.Format("{0} / {1}", iIndex, mCount)})
                        ' The type code is read here, outside the node's own record. The node
                        ' classes do not read it, so it is assigned to their Type after
                        ' ReadObject.
                        mType = br.ReadLong
                        Dim k As Connector
                        Dim v As Vsep
                        Dim cv As ControlValve
                        Dim rv As ReliefValve
                        Dim objTee As Tee
                        Dim objTip As Tip
                        Dim fb As FlowBleed
                        Dim hs As Hsep
                        Dim o As OrificePlate
                        ' Codes 1 to 9 each map to one class. A code outside that range reads
                        ' nothing more and adds nothing to the list for that entry.
                        Select Case mType
                            Case 2
                                k = New Connector
                                k.ReadObject(br)
                                k.Type = Me.mType
                                go.Add(k)
                            Case 5
                                cv = New ControlValve
                                cv.ReadObject(br)
                                cv.Type = Me.mType
                                go.Add(cv)
                            Case 9
                                fb = New FlowBleed
                                fb.ReadObject(br)
                                fb.Type = Me.mType
                                go.Add(fb)
                            Case 7
                                hs = New Hsep
                                ' Unlike the other node readers, both separator readers take the
                                ' component count.
                                hs.ReadObject(br, ncomp)
                                hs.Type = Me.mType
                                go.Add(hs)
                            Case 8
                                o = New OrificePlate
                                o.ReadObject(br)
                                o.Type = Me.mType
                                go.Add(o)
                            Case 4
                                rv = New ReliefValve
                                rv.ReadObject(br)
                                rv.Type = Me.mType
                                go.Add(rv)
                            Case 3
                                objTee = New Tee
                                objTee.ReadObject(br)
                                objTee.Type = Me.mType
                                go.Add(objTee)
                            Case 1
                                objTip = New Tip
                                objTip.ReadObject(br)
                                objTip.Type = Me.mType
                                go.Add(objTip)
                            Case 6
                                v = New Vsep
                                v.ReadObject(br, ncomp)
                                v.Type = Me.mType
                                go.Add(v)
                        End Select
                    Next
            End Select
            Return retValue
        End Function
    End Class
End Namespace
