Imports FnetPipeNetwork
Imports FnetEngine
Imports FnetPropertyFramework
Imports Flarenet
Imports PropertyUtilities
Imports System.Reflection
Imports System.Xml.Linq

Namespace CaseReader
    Public Class XMLExportUtility

        ''' <summary> 
        ''' Setting of the property
        ''' </summary>
        ''' <param name="obj">Flarenet object for which the property is being set</param>
        ''' <param name="objValue">Value of the property</param>
        ''' <param name="fi">Field Info</param>
        ''' <remarks>Properties do not initially preserve the existing types for time varying objects. A POV is initialized as an integer instead of a dynamic integer property. Hence this function.</remarks>
        Public Shared Sub SetObject(ByVal obj As Object, ByVal objValue As Object, ByVal fi As Reflection.FieldInfo)
            ' A missing field or a Nothing value leaves the field unchanged.
            If fi Is Nothing Then Return
            If objValue Is Nothing Then Return

            If objValue.GetType.IsSubclassOf(GetType(SimVarBase)) Then
                ' A Boolean going into a non-Boolean field is stored as Integer 1 or 0, so True
                ' becomes 1.
                If objValue.GetType.Equals(GetType(BooleanSimVar)) AndAlso Not fi.FieldType.Equals(GetType(Boolean)) Then
                    fi.SetValue(obj, IIf(DirectCast(objValue, BooleanSimVar).Value, 1, 0))
                Else
                    fi.SetValue(obj, DirectCast(objValue, SimVarBase).ValueAsObject) 'Avoids conversion between value and valueas object done unncessarily when setting the "Value" property
                End If
            Else
                If objValue.GetType.Equals(GetType(Boolean)) AndAlso Not fi.FieldType.Equals(GetType(Boolean)) Then
                    fi.SetValue(obj, IIf(objValue, 1, 0))
                Else
                    ' No conversion here; the value's type must already be assignable to the
                    ' field.
                    fi.SetValue(obj, objValue)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Reads in the connection data from the XML
        ''' </summary>
        ''' <param name="connections">Connection array in Flarenet data structure</param>
        ''' <param name="uo">Flarenet Base Unit op ex. Valve, Control valve etc related to Flarenet Framework </param>
        ''' <remarks></remarks>
        Public Shared Sub GetConnectionsFromFrameworkUnitOp(ByRef connections As typeConn(), ByVal uo As UnitOperationBase)
            Dim ci As ConnectionInfo = Nothing
            For i = 0 To connections.Length - 1
                ci = Nothing
                ' ConnectionDictionary keys are 1-based while the array is 0-based, so slot i
                ' reads key i + 1. Slots with no entry or no parent unit operation keep their
                ' current values.
                If uo.ConnectionDictionary.TryGetValue(i + 1, ci) AndAlso Not ci Is Nothing AndAlso Not ci.ParentUnitOperation Is Nothing Then
                    ' Position is shifted to 0-based as well: Position 2 gives Idx 1, and
                    ' NotSpecified gives MISSING.
                    connections(i).Idx = IIf(ci.Position = ConnectionPosition.NotSpecified, FnetUtilitiesTypeConverter.MISSING, ci.Position - 1)
                    connections(i).TempName = ci.ParentUnitOperation.Name
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gets simple properties from framework object.
        ''' </summary>
        ''' <param name="mMappingArray">A field mapping array which binds the property in Flarenet to Framework</param>
        ''' <param name="oldcaseobj">In this case, the Flarenet UO object, for example, Valve Class</param>
        ''' <param name="frameworkobj">In this case, this is the Valve Sim class</param>
        ''' <remarks></remarks>
        Public Shared Sub GetSimplePropertiesFromFrameworkObject(ByVal mMappingArray(,) As String, ByVal oldcaseobj As Object, ByVal frameworkobj As Object, ByVal ParamArray exculdedprops() As String)
            Dim ot As Type = oldcaseobj.GetType, nt As Type = frameworkobj.GetType
            ' mMappingArray has two columns, old field name then framework property name, so
            ' Length / 2 is the row count: 6 cells give rows 0 to 2.
            For idx As Integer = 0 To mMappingArray.Length / 2 - 1
                Dim f As FieldInfo = ot.GetField(mMappingArray(idx, 0), BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim p As PropertyInfo = nt.GetProperty(mMappingArray(idx, 1))
                ' Exclusions match the framework property name, trimmed and case-sensitive. A name
                ' with no non-public instance field gives f Nothing, which SetObject ignores.
                If Not p Is Nothing AndAlso (exculdedprops Is Nothing OrElse Not exculdedprops.ToList.Exists(Function(s) s.Trim.Equals(p.Name.Trim))) Then
                    If Not p Is Nothing Then SetObject(oldcaseobj, p.GetValue(frameworkobj, Nothing), f)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Write connection xml from flarenet engine data structure
        ''' </summary>
        ''' <param name="uoelem">This is the XElement object where the connection data is written to on the XML object</param>
        ''' <param name="connections">This is the connection array on the Flarenet Object</param>
        ''' <remarks></remarks>
        Public Shared Sub WriteConnectionXML(ByRef uoelem As XElement, connections As typeConn())

            For i As Integer = 0 To connections.Length - 1
                ' Element names are 1-based: slot 0 writes Connection1 and ConnectionPoint1. A
                ' Nothing TempName makes GetElementWithAttribute return Nothing, which Add
                ' ignores, so that element is left out.
                uoelem.Add(GetElementWithAttribute("Connection" + (i + 1).ToString, "Value", connections(i).TempName))
                uoelem.Add(GetElementWithAttribute("ConnectionPoint" + (i + 1).ToString, "Value", connections(i).Idx))
            Next
        End Sub

        ''' <summary>
        ''' Writes simple properties(properties with just single and double mostly) from the old case objects into XML
        ''' </summary>
        ''' <param name="baseelem">This is called only when writing connection data where the name of the upstream node and downstream node need to be specified</param>
        ''' <param name="mMappingArray">A mapping array binds the new property name to the old property name. ex. FlowVelocitySimVar is now on flarenet level modified as Velocity</param>
        ''' <param name="oldcaseobj">The flarenet level object which is strongly typed to the Flarenet UO ex. Control Valve or Valve</param>
        ''' <remarks></remarks>
        Public Shared Sub WriteSimplePropertiesXML(ByRef baseelem As XElement, mMappingArray As String(,), ByVal oldcaseobj As Object, ByVal ParamArray exculdedfields() As String)
            Dim t As Type = oldcaseobj.GetType

            ' Same two-column layout as GetSimplePropertiesFromFrameworkObject, but here
            ' exclusions match the old field name. Every column-0 name must exist as a non-public
            ' instance field, since f is used without a check.
            For idx As Integer = 0 To mMappingArray.Length / 2 - 1
                Dim f As FieldInfo = t.GetField(mMappingArray(idx, 0), BindingFlags.Instance Or BindingFlags.NonPublic)
                If exculdedfields Is Nothing OrElse Not exculdedfields.ToList.Exists(Function(s) s.Trim.Equals(f.Name.Trim)) Then
                    If Not f.GetValue(oldcaseobj) Is Nothing Then
                        Dim value As String = f.GetValue(oldcaseobj).ToString
                        ' Both operands of And are evaluated; value is not Nothing at this point.
                        If f.FieldType.Equals(GetType(String)) And value.Trim.Equals("-32767") Then
                            value = String.Empty
                        End If
                        ' An empty column-1 name reads the field but writes nothing.
                        If Not String.IsNullOrEmpty(mMappingArray(idx, 1)) Then
                            baseelem.Add(GetElementWithAttribute(mMappingArray(idx, 1), "Value", value))
                        End If
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Gets element with an attribute. Used to write into the XML file.
        ''' </summary>
        ''' <param name="name">Name of the XElement</param>
        ''' <param name="attribute">Name of the attribute</param>
        ''' <param name="attributevalue">Value of the attribute</param>
        ''' <returns>An XElement with attribute information initialized</returns>
        ''' <remarks></remarks>
        Public Shared Function GetElementWithAttribute(ByVal name As String, ByVal attribute As String, ByVal attributevalue As Object) As XElement
            Dim xe As XElement = New XElement(name)
            ' Returns Nothing rather than an element without the attribute; callers pass the
            ' result to XElement.Add, which ignores Nothing.
            If Not attributevalue Is Nothing Then
                xe.SetAttributeValue(attribute, attributevalue.ToString())
                Return xe
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Elevation and Label information has been moved into new structures, especially rotation fliptype for elevation. This structure in SP2015 read from the point information.
        ''' </summary>
        ''' <param name="xPos"></param>
        ''' <param name="yPos"></param>
        ''' <param name="xLabelPos"></param>
        ''' <param name="yLabelPos"></param>
        ''' <param name="rotationValue"></param>
        ''' <remarks></remarks>
        Public Shared Sub TransformToOldPFDPositions(ByRef xPos As Double, ByRef yPos As Double, ByRef xLabelPos As Double, ByRef yLabelPos As Double, ByRef rotationValue As Integer, Optional zoom As Double = 15)
            ' Inverse of the reader's division: 20 at zoom 15 gives 300.
            xPos = xPos * zoom
            yPos = yPos * zoom
            xLabelPos = xLabelPos * zoom
            yLabelPos = yLabelPos * zoom
            ' Only rx180 and rxno are exchanged; every other rotation value passes through
            ' unchanged.
            Select Case rotationValue
                Case Rotation.rx180
                    rotationValue = Rotation.rxno
                Case Rotation.rxno
                    rotationValue = Rotation.rx180
            End Select
        End Sub

        ''' <summary>
        ''' Replacements run in order, and Nothing gives an empty string. Example: "Line (A)+B"
        ''' becomes "Line_.A.pB". All bracket kinds map to ".", so "A(1)" and "A[1]" yield the same
        ''' name.
        ''' </summary>
        Public Shared Function GetValidName(ByVal name As String) As String
            If name IsNot Nothing Then

                'Write Valid Name
                GetValidName = name
                GetValidName = GetValidName.Replace("+", "p")
                GetValidName = GetValidName.Replace("*", "s")
                GetValidName = GetValidName.Replace("[", ".")
                GetValidName = GetValidName.Replace("]", ".")
                GetValidName = GetValidName.Replace("(", ".")
                GetValidName = GetValidName.Replace(")", ".")
                GetValidName = GetValidName.Replace("{", ".")
                GetValidName = GetValidName.Replace("}", ".")
                GetValidName = GetValidName.Replace("<", ".")
                GetValidName = GetValidName.Replace(">", ".")
                GetValidName = GetValidName.Replace(" ", "_")
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Apostrophes are escaped first, so the ones produced below stay literal. Only when the
        ''' text contains &amp;quot; are literal double quotes turned into apostrophes and then
        ''' &amp;quot; decoded to a double quote; reversing those two steps would turn the decoded
        ''' quotes into apostrophes too. Example: a'b &amp;quot;c&amp;quot; "d" becomes a&amp;apos;b
        ''' "c" 'd'. Nothing gives an empty string.
        ''' </summary>
        Public Shared Function GetHysysXMLModelName(ByVal line As String) As String
            If line IsNot Nothing Then
                GetHysysXMLModelName = line
                If GetHysysXMLModelName.Contains("'") Then
                    GetHysysXMLModelName = GetHysysXMLModelName.Replace("'", "&apos;")
                End If
                If GetHysysXMLModelName.Contains("&quot;") Then
                    GetHysysXMLModelName = GetHysysXMLModelName.Replace("""", "'")
                    GetHysysXMLModelName = GetHysysXMLModelName.Replace("&quot;", """")
                End If
            Else
                Return String.Empty
            End If
        End Function

    End Class
End Namespace
