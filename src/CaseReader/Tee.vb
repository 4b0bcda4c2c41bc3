' Reads a tee record from a binary case file, converts it into a framework tee, and rebuilds it
' from one for XML export. ReadObject decodes seven layout versions. Some fields that older
' versions lack get defaults, and others keep their current values. GetFrameworkObject creates the
' framework tee, and SetObject copies the fields through the mapping table by reflection before
' setting the position. Initialize runs the same table in reverse from a framework tee, and GetXML
' then writes the fields and the three connections.
Imports System.Reflection


Namespace CaseReader
    Public Class Tee
        Implements IOldFormatExportSupport

        Private mVersion As Integer
        Public Type As Long
        ''' <summary>
        ''' Upper bound 2 gives three connection slots, read in order before the name.
        ''' </summary>
        Private mConnections(2) As typeConn

        Private mName As String
        Private mLocation As String
        Private mIgnore As Integer
        Private mAngle As Integer
        Private mChokeMethod As Long
        Private mLossMethod As Integer
        Private mOrientation As Integer
        Private mSeparate As Integer
        Private mCannotTear As Integer
        Private mPartialBody As Integer
        Private mConnectorIfIncomplete As Integer
        Private mMillerExtrapolate As Integer
        Private mBodyMatches As Long

        Private mTwoPhase As Integer
        Private mIncomp As Integer
        Private mIncompTran As Double
        Private mIsothermal As Integer

        Private mRotation As Integer

        ''' <summary>
        ''' Rows pair private fields with framework tee properties; for example, mAngle maps to
        ''' Theta, mPartialBody to BodyDimension and mBodyMatches to Body. The first column must
        ''' match a private field's exact spelling for GetField to find it.
        ''' </summary>
        Dim mMappingWithFrameworkTee(,) As String = {{"mName", "Name"},
                                                     {"mLocation", "Location"},
                                                     {"mIgnore", "Ignore"},
                                                     {"mAngle", "Theta"},
                                                     {"mChokeMethod", "ChokeMethod"},
                                                     {"mLossMethod", "FittingLossMethod"},
                                                     {"mOrientation", "Orientation"},
                                                     {"mSeparate", "Separate"},
                                                     {"mCannotTear", "CannotTear"},
                                                     {"mPartialBody", "BodyDimension"},
                                                     {"mConnectorIfIncomplete", "ConnectorIfIncomplete"},
                                                     {"mMillerExtrapolate", "MillerChartExtrapolation"},
                                                     {"mBodyMatches", "Body"},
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

            Select Case mVersion
                ' Traced for a version 4 record: after the separate flag it reads mCannotTear and
                ' the four two-phase values. It then sets mPartialBody to 1, skips the connector
                ' and Miller flags, reads position and rotation, and finally reads mBodyMatches.
                Case 1, 2, 3, 4, 5, 6, 7
                    'Connections
                    With br
                        For i = 0 To mConnections.Length - 1
                            mConnections(i).TempName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                            mConnections(i).Idx = br.ReadLong
                        Next
                        mName = New String(.ReadChars(30)).Trim("#".ToCharArray).Trim
                        mLocation = New String(.ReadChars(30)).TrimEnd()
                        mIgnore = .ReadInteger
                        mAngle = .ReadInteger
                        mChokeMethod = .ReadLong
                        mLossMethod = .ReadInteger
                        mOrientation = .ReadInteger
                        mSeparate = .ReadInteger
                        ' Before version 3, mCannotTear is not read and keeps its current value, 0
                        ' on a new instance. The same holds for mConnectorIfIncomplete before
                        ' version 6, mMillerExtrapolate before version 7 and mBodyMatches in
                        ' version 1.
                        If mVersion >= 3 Then mCannotTear = .ReadInteger
                        ' Unlike the later flags, these four get explicit values. Versions 1 to 3
                        ' therefore pass two-phase 0, swage method 1, transition 10 and isothermal
                        ' 0 to the framework tee.
                        mTwoPhase = 0
                        mIncomp = 1
                        mIncompTran = 10
                        mIsothermal = 0
                        If mVersion >= 4 Then
                            mTwoPhase = .ReadInteger
                            mIncomp = .ReadInteger
                            mIncompTran = .ReadDouble
                            mIsothermal = .ReadInteger
                        End If
                        If mVersion >= 5 Then
                            mPartialBody = .ReadInteger
                        Else
                            ' Records older than version 5 have no body dimension value and get 1.
                            mPartialBody = 1
                        End If
                        If mVersion >= 6 Then
                            mConnectorIfIncomplete = .ReadInteger
                        End If
                        If mVersion >= 7 Then
                            mMillerExtrapolate = .ReadInteger
                        End If

                        x = br.ReadSingle
                        y = br.ReadSingle
                        tx = br.ReadSingle
                        ty = br.ReadSingle
                        mRotation = .ReadInteger
                        ' Version 2 put mBodyMatches after the rotation, so it is the last value
                        ' in the record and must stay after the position reads.
                        If mVersion >= 2 Then
                            mBodyMatches = .ReadLong
                        End If
                    End With
            End Select

        End Function

        Private Function SetObject(ByVal frameworkTee As FlarenetFramework.Tee) As Boolean


            ' The 17-row table has Length 34, so i runs from 0 to 16, one pass per row.
            For i As Integer = 0 To mMappingWithFrameworkTee.Length / 2 - 1
                Dim field As FieldInfo = Me.GetType().GetField(mMappingWithFrameworkTee(i, 0), BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim propInfo As PropertyInfo = frameworkTee.GetType().GetProperty(mMappingWithFrameworkTee(i, 1))

                Utility.SetObject(frameworkTee, field.GetValue(Me), propInfo)
            Next

            Utility.SetPositionInfoForUnitOperation(frameworkTee, x, y, tx, ty, mRotation)

        End Function

        ''' <summary>
        ''' Must follow ReadObject, since the factory gets Name and SetObject copies the fields that
        ''' ReadObject filled.
        ''' </summary>
        Function GetFrameworkObject() As UnitOperationBase
            Dim frameworkTee As FlarenetFramework.Tee = objFactory.CreateUO(GetType(FlarenetFramework.Tee), Name)
            SetObject(frameworkTee)
            Return frameworkTee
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
        ''' obj must be a framework tee. Its mapped properties and three connections are copied back
        ''' into these fields for GetXML.
        ''' </summary>
        Public Sub Initialize(ByVal obj As BaseObject)
            Dim frameworkTee As FlarenetFramework.Tee = obj
            XMLExportUtility.GetSimplePropertiesFromFrameworkObject(mMappingWithFrameworkTee, Me, frameworkTee)
            XMLExportUtility.GetConnectionsFromFrameworkUnitOp(mConnections, frameworkTee)
        End Sub

        Public Function GetXML() As XElement Implements IOldFormatExportSupport.GetXML

            Dim xRoot As New XElement("Tee")

            ' Element names follow the export format rather than the mapping table, so mAngle is
            ' written as BranchAngleIndex. Connections are added last.
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Name", "Value", mName))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Location", "Value", mLocation))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Ignored", "Value", mIgnore))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("BranchAngleIndex", "Value", mAngle))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("Body", "Value", mBodyMatches))

            xRoot.Add(XMLExportUtility.GetElementWithAttribute("FittingLossMethod", "Value", mLossMethod))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("MillerExtrapolate", "Value", mMillerExtrapolate))

            xRoot.Add(XMLExportUtility.GetElementWithAttribute("TwoPhaseCorrection", "Value", mTwoPhase))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("SwageMethod", "Value", mIncomp))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("CompressibleTransition", "Value", mIncompTran))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("IsothermalDP", "Value", mIsothermal))

            xRoot.Add(XMLExportUtility.GetElementWithAttribute("BodyDimension", "Value", mPartialBody))
            xRoot.Add(XMLExportUtility.GetElementWithAttribute("ConnectorIfIncomplete", "Value", mConnectorIfIncomplete))

            XMLExportUtility.WriteConnectionXML(xRoot, mConnections)

            Return xRoot

        End Function

    End Class

End Namespace
