' Reads a relief valve record from a binary case file, converts it into a framework relief valve,
' and turns one back into XML for export. ReadObject follows a layout with five versions and
' defaults or skips what older versions lack. GetFrameworkObject creates the framework valve, and
' SetObject copies the fields across by reflection through the mapping table, then sets the
' position. For export, Initialize refills the fields from a framework valve through the same
' table. GetXML then writes them together with the valve's source data, which it finds by name in
' the application's current scenario. The orifice code is held as an en_OrificeCode integer and
' converted to and from its four-character text.
Imports System.Reflection
Imports Common

Namespace CaseReader
    Public Class ReliefValve
        Implements IOldFormatExportSupport

        Private mVersion As Integer
        Public Type As Long
        ''' <summary>
        ''' Upper bound 0 gives a single connection slot.
        ''' </summary>
        Private mConnections(0) As typeConn

        Private mName As String
        Private mLocation As String
        Private mMAWP As Double
        Private mDiameter As Double
        Private mValveArea As Double
        Private mValveType As Integer
        Private mValveCount As Integer

        Private mMechPres As Double
        Private mOrifice As Integer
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
        Private mIsentropicCalc As Integer

        ''' <summary>
        ''' Rows pair private fields with framework relief valve properties. GetField matches the
        ''' first column against non-public instance fields by exact spelling, including the
        ''' lower-case mlength.
        ''' </summary>
        Dim mMappingWithFrameworkPsv(,) As String = {{"mName", "Name"},
                                                     {"mLocation", "Location"},
                                                     {"mMAWP", "MAWP"},
                                                     {"mDiameter", "FlangeDiameter"},
                                                     {"mValveArea", "ValveArea"},
                                                     {"mValveType", "ValveType"},
                                                     {"mValveCount", "ValveCount"},
                                                     {"mMechPres", "MechPres"},
                                                     {"mOrifice", "OrificeType"},
                                                     {"mlength", "Length"},
                                                     {"mElevation", "ElevationChange"},
                                                     {"mMaterial", "Material"},
                                                     {"mRoughness", "Roughness"},
                                                     {"mNominal", "NominalDiameter"},
                                                     {"mSchedule", "Schedule"},
                                                     {"mInternal", "InternalDiameter"},
                                                     {"mThickness", "Thickness"},
                                                     {"mUseClass", "UsePipeClass"},
                                                     {"mKoffset", "KOffset"},
                                                     {"mKmultiply", "KMultiply"},
                                                     {"mIsentropicCalc", "IsentropicCalc"}}

        'Position Info
        Private x As Single
        Private y As Single
        Private tx As Single
        Private ty As Single

        Public Function ReadObject(ByVal br As VB6BinaryReader) As Boolean

            Dim i As Integer
            Dim tmpOrifice As String


            mVersion = br.ReadLong

            Select Case mVersion
                ' Versions 1 to 5 share one reader, and each later version adds fields at fixed
                ' points. Version 3 inserts the mechanical pressure and orifice block before the
                ' position. Version 2 adds the piping block after the rotation. Version 5 adds one
                ' value at the very end.
                Case 1, 2, 3, 4, 5

                    'Connections
                    With br
                        For i = 0 To mConnections.Length - 1
                            ' '#' is stripped before spaces. So a field reading "  #PSV-1#"
                            ' followed by padding has spaces at both ends at the first trim and
                            ' ends up as "#PSV-1#".
                            mConnections(i).TempName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                            mConnections(i).Idx = br.ReadLong
                        Next
                        mName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                        mLocation = New String(.ReadChars(30)).TrimEnd()
                        mMAWP = .ReadDouble
                        mDiameter = .ReadDouble
                        mValveArea = .ReadDouble
                        mValveType = .ReadInteger
                        mValveCount = .ReadInteger

                        If mVersion >= 3 Then
                            mMechPres = .ReadDouble
                            ' The orifice code takes four characters. After trimming, "api_" is
                            ' prefixed and the result is parsed case-insensitively as an
                            ' en_OrificeCode name, so the text "d" would match a member named
                            ' api_D.
                            tmpOrifice = New String(.ReadChars(4)).Trim
                            Try
                                tmpOrifice = "api_" & tmpOrifice
                                mOrifice = [Enum].Parse(GetType(en_OrificeCode), tmpOrifice, True)
                            Catch ex As Exception
                                mOrifice = 0
                            End Try
                            If mVersion = 3 Then
                                ' Only version 3 stores these three integers. They are read solely
                                ' to move the stream on to the position data and are then dropped.
                                Dim bubbleFlow = .ReadInteger
                                Dim twoPhaseCorr = .ReadInteger
                                Dim usePsvManufData = .ReadInteger
                            End If
                        Else
                            ' Versions 1 and 2 have no mechanical pressure or orifice code, so
                            ' both get fixed values.
                            mMechPres = -32767
                            mOrifice = 0
                        End If

                        x = br.ReadSingle
                        y = br.ReadSingle
                        tx = br.ReadSingle
                        ty = br.ReadSingle
                        mRotation = .ReadInteger

                        If mVersion >= 2 Then
                            mlength = .ReadDouble
                            mElevation = .ReadDouble
                            mMaterial = .ReadInteger
                            mRoughness = .ReadDouble
                            ' The nominal size and schedule are 20-character blocks kept
                            ' untrimmed, so their padding is carried into the framework object and
                            ' the XML.
                            mNominal = New String(.ReadChars(20))
                            mSchedule = New String(.ReadChars(20))
                            mInternal = .ReadDouble
                            mThickness = .ReadDouble
                            mUseClass = .ReadInteger
                            mKoffset = .ReadDouble
                            mKmultiply = .ReadDouble
                        End If
                        ' Before version 5, mIsentropicCalc is not read and keeps its current
                        ' value, 0 on a new instance.
                        If mVersion >= 5 Then
                            mIsentropicCalc = .ReadInteger
                        End If
                    End With

            End Select

        End Function

        Private Function SetObject(ByVal frameworkValve As FlarenetFramework.ReliefValve) As Boolean


            ' The 21-row table has Length 42, so i runs from 0 to 20.
            For i As Integer = 0 To mMappingWithFrameworkPsv.Length / 2 - 1
                Dim field As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkPsv(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim propInfo As PropertyInfo = frameworkValve.GetType().GetProperty(mMappingWithFrameworkPsv(i, 1))

                Utility.SetObject(frameworkValve, field.GetValue(Me), propInfo)
            Next

            Utility.SetPositionInfoForUnitOperation(frameworkValve, x, y, tx, ty, mRotation)

        End Function

        ''' <summary>
        ''' Must follow ReadObject, because Name and every copied value come from the fields it
        ''' fills.
        ''' </summary>
        Function GetFrameworkObject() As UnitOperationBase
            Dim frameworkValve As FlarenetFramework.ReliefValve = objFactory.CreateUO(GetType(FlarenetFramework.ReliefValve), Name)
            SetObject(frameworkValve)
            Return frameworkValve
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
        ''' obj must be a framework relief valve. Its mapped properties go back into these fields
        ''' and its connection into the single slot, ready for GetXML.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)

            Dim frameworkValve As FlarenetFramework.ReliefValve = obj
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkPsv, Me, frameworkValve)
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, frameworkValve)

        End Sub

        Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML

            Dim xRoot As New XElement("ReliefValve")

            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("FlangeInternalDiameter", "Value", mDiameter))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("MAWP", "Value", mMAWP))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("ValveTypeFlag", "Value", mValveType))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("ValveCount", "Value", mValveCount))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("OrificeAreaPerValve", "Value", mValveArea))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("MechPressure", "Value", mMechPres))

            ' Four spaces match the width of the code in the binary record and are written when
            ' mOrifice is 0. Otherwise the enum name loses its first four characters, the "api_"
            ' prefix added on reading, so a member api_D is written as D.
            Dim orifice As String = "    "
            If mOrifice <> 0 Then
                Dim tmpOrifice As en_OrificeCode = mOrifice
                orifice = tmpOrifice.ToString.Substring(4)
            End If
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("OrificeType", "Value", orifice))

            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Length", "Value", mlength))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("ElevationChange", "Value", mElevation))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("MaterialCode", "Value", mMaterial))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Roughness", "Value", mRoughness))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("InternalDiameter", "Value", mInternal))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("NominalDiameter", "Value", mNominal))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Schedule", "Value", mSchedule))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("UsePipeClass", "Value", mUseClass))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("K1", "Value", mKoffset))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("K2", "Value", mKmultiply))


            ' Names are compared after trimming, and the first unit operation that matches
            ' supplies the UID used to fetch source data from the current scenario.
            Dim uo As UnitOperationBase = FlarenetApplication.Instance.GetUnitOps().Find(Function(uo_) uo_.Name.Trim().Equals(mName.Trim()))
            Dim frameworkSourceData As FlarenetFramework.SourceData = FlarenetApplication.Instance.GetCurrentScenario().GetSourceData(uo.UID)
            Dim sourceDataInternal As CaseReader.SourceData = New CaseReader.SourceData()
            sourceDataInternal.Initialize(frameworkSourceData)
            ' The source data is converted through CaseReader.SourceData. Its child elements are
            ' added directly under the relief valve element, not wrapped in their own element.
            For Each xElem As XElement In sourceDataInternal.GetXML().Elements()
                xRoot.Add(xElem)
            Next

            ' Connections are written after the source data, so they come last inside the element.
            XMLExportUtility.WriteConnectionXML(xRoot, mConnections)

            Return xRoot
        End Function

    End Class

End Namespace
