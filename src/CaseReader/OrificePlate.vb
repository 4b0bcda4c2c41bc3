' Reads an orifice plate record from a binary case file, turns it into a framework orifice plate,
' and can rebuild the record from one for XML export. ReadObject fills the private fields in the
' exact order of the record. GetFrameworkObject then creates the framework object, and SetObject
' copies the fields into it by reflection through the mapping table, then sets the position. For
' export the flow runs the other way: Initialize pulls the framework properties and connections
' back into the same fields through the same table, and GetXML writes them out.
Imports System.Reflection
Imports Common

Namespace CaseReader
    Public Class OrificePlate
        Implements IOldFormatExportSupport

        ''' <summary>
        ''' Record layout version, read first. Only 1 and 2 are decoded; any other value leaves
        ''' every other field as it was.
        ''' </summary>
        Private mVersion As Integer
        Public Type As Long
        ''' <summary>
        ''' Upper bound 1 gives two connection slots, each read as a 30-character name followed by
        ''' an index.
        ''' </summary>
        Private mConnections(1) As typeConn

        Private mName As String
        Private mLocation As String
        Private mIgnore As Integer
        Private mDiameter As Double
        Private mDratioIn As Double
        Private mDratioOut As Double
        Private mChokeMethod As Long
        Private mLossMethod As Integer
        Private mTwoPhase As Integer
        Private mIncomp As Integer
        Private mIncompTran As Double
        Private mIsothermal As Integer
        Private mRotation As Integer

        ''' <summary>
        ''' Each row pairs a private field of this class with a property of the framework orifice
        ''' plate. SetObject and Initialize look up the first column with GetField, so it must match
        ''' a field's exact spelling. A renamed field leaves GetField returning Nothing for that
        ''' row.
        ''' </summary>
        Dim mMappingWithFrameworkOrifice(,) As String = {{"mName", "Name"},
                                                         {"mLocation", "Location"},
                                                         {"mIgnore", "Ignore"},
                                                         {"mDiameter", "Diameter"},
                                                         {"mDratioIn", "UpstreamDiameterRatio"},
                                                         {"mDratioOut", "DownstreamDiameterRatio"},
                                                         {"mChokeMethod", "ChokeMethod"},
                                                         {"mLossMethod", "FittingLossMethod"},
                                                         {"mTwoPhase", "TwoPhaseCorrection"},
                                                         {"mIncomp", "SwageMethod"},
                                                         {"mIncompTran", "CompressibleTransition"},
                                                         {"mIsothermal", "IsothermalPressureDrop"}}

        'Position Info
        Private x As Single
        Private y As Single
        Private tx As Single
        Private ty As Single

        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean

            Dim i As Integer

            mVersion = br.ReadLong

            ' Version 2 adds four values after the loss method. Version 1 records take fixed
            ' values for them instead.
            Select Case mVersion
                Case 1, 2
                    'Connections
                    With br
                        For i = 0 To mConnections.Length - 1
                            ' Each text field is a fixed 30-character block. Connection names lose
                            ' '#' at both ends and then whitespace, and so does the name. The
                            ' location loses only trailing whitespace.
                            mConnections(i).TempName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                            mConnections(i).Idx = br.ReadLong
                        Next
                        mName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                        mLocation = New String(.ReadChars(30)).TrimEnd()
                        mIgnore = .ReadInteger
                        mDiameter = .ReadDouble
                        mDratioIn = .ReadDouble
                        mDratioOut = .ReadDouble
                        mChokeMethod = .ReadLong
                        mLossMethod = .ReadInteger

                        ' These are set before the version test, so a version 1 record still ends
                        ' up with two-phase 0, swage method 1, transition 10 and isothermal 0 for
                        ' SetObject to pass on.
                        mTwoPhase = 0
                        mIncomp = 1
                        mIncompTran = 10
                        mIsothermal = 0
                        If mVersion >= 2 Then
                            mTwoPhase = .ReadInteger
                            mIncomp = .ReadInteger
                            mIncompTran = .ReadDouble
                            mIsothermal = .ReadInteger
                        End If

                        ' Position and rotation come after the parameter block, so fields read
                        ' above must keep the order the file uses.
                        x = br.ReadSingle
                        y = br.ReadSingle
                        tx = br.ReadSingle
                        ty = br.ReadSingle
                        mRotation = .ReadInteger
                    End With

            End Select

        End Function

        Private Function SetObject(ByVal frameworkPlate As FlarenetFramework.OrificePlate) As Boolean


            ' Length of a two-dimensional array counts every cell. The 12 rows give 24, which
            ' halves to 12, so i runs from 0 to 11, one pass per row.
            For i As Integer = 0 To mMappingWithFrameworkOrifice.Length / 2 - 1
                Dim field As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkOrifice(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim propInfo As PropertyInfo = frameworkPlate.GetType().GetProperty(mMappingWithFrameworkOrifice(i, 1))

                ' The field value is read from this instance by reflection and handed, with the
                ' target property, to Utility.SetObject, which assigns it on the framework plate.
                Utility.SetObject(frameworkPlate, field.GetValue(Me), propInfo)
            Next

            Utility.SetPositionInfoForUnitOperation(frameworkPlate, x, y, tx, ty, mRotation)

        End Function

        ''' <summary>
        ''' Expects ReadObject to have run, since the factory is given Name and SetObject copies the
        ''' fields that ReadObject filled.
        ''' </summary>
        Function GetFrameworkObject() As UnitOperationBase
            Dim frameworkPlate As FlarenetFramework.OrificePlate = objFactory.CreateUO(GetType(FlarenetFramework.OrificePlate), Name)
            SetObject(frameworkPlate)
            Return frameworkPlate
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property ConName(ByVal index As Integer) As String
            Get
                Return mConnections(index).TempName
            End Get
        End Property

        ''' <summary>
        ''' Reverse of SetObject: obj must be a framework orifice plate. Its mapped properties and
        ''' two connections are written back into these fields so that GetXML can export them.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)

            Dim oP As FlarenetFramework.OrificePlate = obj
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkOrifice, Me, oP)
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, oP)

        End Sub

        Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML

            ' Element names here differ from the framework property names in the table; for
            ' example, mDratioIn is written as OrificeInletDiameterRatio. Connections are appended
            ' last.
            Dim oPlate As New XElement("OrificePlate")

            oPlate.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("OrificeDiameter", "Value", mDiameter))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("OrificeInletDiameterRatio", "Value", mDratioIn))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("OrificeOutletDiameterRatio", "Value", mDratioOut))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("FittingLossMethod", "Value", mLossMethod))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseCorrection", "Value", mTwoPhase))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("SwageMethod", "Value", mIncomp))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("CompressibleTransition", "Value", mIncompTran))
            oPlate.Add(XMLExportUtility.GetElementWithAttribute("IsothermalDP", "Value", mIsothermal))

            XMLExportUtility.WriteConnectionXML(oPlate, mConnections)

            Return oPlate
        End Function

    End Class

End Namespace
