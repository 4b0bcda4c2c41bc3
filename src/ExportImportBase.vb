' Builds XML definition elements by reflecting over model classes, for the export and import
' classes derived from it. WriteElements sends each property to a simple-value, generic or class
' writer. Those writers append elements to mDefDoc and leave element naming details and attributes
' to the MustOverride writers a derived class supplies. SourceData and Curves properties are not
' written where they are met: their father node and property lists are cached in a four-entry
' dictionary, then written later by CreateSourceData or CreateCurve, which clear the cache.
' Attribute helpers read and write attributes named by Common.en_Attribute, return the
' NoAttributes text for missing data and treat the text -32767 as no value. ParseOffset turns an
' Offset expression into numbers by putting the current curve and curve point indexes in place of
' %tokens and evaluating + - * / with a small evaluator.
Imports System.Xml
Imports System.Xml.Linq
''' <summary>
''' Derived classes must supply GetDefXML(Boolean) and the element and attribute writers. Every
''' method here that appends nodes uses mDefDoc, so that document must be assigned before any Write
''' or Create method runs.
''' </summary>
Public MustInherit Class ExportImportBase

#Region "Declare"
#Region "Progress Event"
    ''' <summary>
    ''' Raised only through RaiseProgressEvent and RaiseItemEvent, because a Visual Basic event can
    ''' be raised only by the class that declares it, so derived classes must go through those
    ''' protected helpers.
    ''' </summary>
    Public Event ProgressEvent(value As String)
    Public Event ItemEvent(value As String)
#End Region
#Region "Dictionary"
    ''' <summary>
    ''' Sentinel text the getters return instead of Nothing when the data is not there.
    ''' </summary>
    Public Const NoAttributes As String = "NoAttributes"
#End Region
#Region "Property"
    ' Private Member
    Private m_Export As String
    ''' <summary>
    ''' Holds the enum's integer as decimal text; for example en_FileType.excel is kept as "2", and
    ''' FileType converts both ways.
    ''' </summary>
    Private m_FileType As String
    Private m_Version As String
    Private m_LogImport As Boolean
    Private m_LogFileName As String
    Private m_FileName As String
    'Public member
    Public Enum en_FileType
        xml
        access
        excel
    End Enum

    ''' <summary>
    ''' Names the attribute that IsExportOrImport reads. The base returns an empty name, so a
    ''' derived class overrides it to point both IsExportOrImport overloads at its own attribute.
    ''' </summary>
    Public Overridable ReadOnly Property strExportOrImport As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Property ExportOrImport As String
        Get
            Return m_Export
        End Get
        Set(value As String)
            m_Export = value
        End Set
    End Property

    Public Property FileType As en_FileType
        Get
            Return CType(CInt(m_FileType), en_FileType)
        End Get
        Set(value As en_FileType)
            m_FileType = CStr(CInt(value))
        End Set
    End Property

    Public Property Version As String
        Get
            Return m_Version
        End Get
        Set(value As String)
            m_Version = value
        End Set
    End Property

    Public Property LogImport As Boolean
        Get
            Return m_LogImport
        End Get
        Set(value As Boolean)
            m_LogImport = value
        End Set
    End Property

    Public Property LogFileName As String
        Get
            Return m_LogFileName
        End Get
        Set(value As String)
            m_LogFileName = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            m_FileName = value
        End Set
    End Property

    ''' <summary>
    ''' Document that AppendNewNode uses to create every new element, so the father nodes passed to
    ''' the writers must belong to it.
    ''' </summary>
    Public Property DefDoc As XmlDocument
        Get
            Return mDefDoc
        End Get
        Set(value As XmlDocument)
            mDefDoc = value
        End Set
    End Property

    ''' <summary>
    ''' LINQ form of the definition, filled by GetDefXML(String). It is separate from DefDoc, and
    ''' nothing here keeps the two in step.
    ''' </summary>
    Public Property DefDocument As XDocument
        Get
            Return mDefDocument
        End Get
        Set(value As XDocument)
            mDefDocument = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only from outside; derived classes assign mDataDocument directly.
    ''' </summary>
    Public ReadOnly Property DataDocument As XDocument
        Get
            Return mDataDocument
        End Get
    End Property
#End Region
#Region "Node"
    Protected mDefDocument As XDocument
    Protected mDataDocument As XDocument
    Protected mDefDoc As XmlDocument
    Protected mDataDoc As XmlDocument
    ''' <summary>
    ''' ParseOffset puts this index in place of the first %token in an Offset and m_IndexCurvePt in
    ''' place of every later one. Both start at 0 and are only read in this class.
    ''' </summary>
    Protected m_IndexCurve As Integer = 0
    Protected m_IndexCurvePt As Integer = 0
    ''' <summary>
    ''' Pending SourceData write: key 0 is the father node, 1 the type name, 2 the owner property
    ''' and 3 the property list. It is Nothing when no write is pending.
    ''' </summary>
    Private mDicSourceData As Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Pending curve write with the same keys, except that key 1 holds the PropertyInfo itself.
    ''' CacheCurve fills it and CreateCurve consumes it.
    ''' </summary>
    Private mDicCurve As Dictionary(Of Integer, Object)
    Protected mDictionaryType As Dictionary(Of String, Type)
#End Region
#End Region

#Region "Public Function"
    Public MustOverride Sub GetDefXML(ByVal bWizard As Boolean)
#End Region

#Region "Private Function"
    Protected MustOverride Sub WriteLoopingElements(ByVal pi() As Reflection.PropertyInfo,
                                                    ByVal oldp As Reflection.PropertyInfo,
                                                    ByVal node As XmlElement,
                                                    bContained As Boolean)

    Protected MustOverride Sub WriteFractionChildElements(ByVal strName As String, ByVal fathernode As XmlElement,
                                                          ByVal type As Type, Optional p As Reflection.PropertyInfo = Nothing)
    Protected MustOverride Sub WriteCurveChildElements(ByVal strName As String, ByVal fathernode As XmlElement,
                                                       ByVal type As Type, Optional p As Reflection.PropertyInfo = Nothing)

    Protected MustOverride Sub WriteCurvePtChildElements(ByVal strName As String, ByVal fathernode As XmlElement,
                                                         ByVal type As Type, Optional p As Reflection.PropertyInfo = Nothing)

    Protected MustOverride Sub WriteChildElementAttributes(ByVal strName As String, ByVal node As XmlElement,
                                                           Optional type As Type = Nothing, Optional p As Reflection.PropertyInfo = Nothing)
    Protected MustOverride Sub WriteElementAttributes(ByVal node As XmlElement, ByVal strObjectName As String, ByVal strItemTag As String, ByVal strContained As String)
    Protected MustOverride Sub WriteFatherElementAttributes(ByVal xmlnode As XmlElement, ByVal node As KeyValuePair(Of String, Type))
    Protected MustOverride Sub WritePFDLayoutElementAttributes(ByVal xmlnode As XmlElement)

    ''' <summary>
    ''' Writes the six layout children in a fixed order. Only RotationFlipType is passed as Double
    ''' and the rest as String; WriteChildElementAttributes decides what each type means.
    ''' </summary>
    Protected Overridable Sub WritePFDLayoutChildElements(ByVal fathernode As XmlElement)
        WriteChildElements("ItemName", fathernode, GetType(String))
        WriteChildElements("XPosition", fathernode, GetType(String))
        WriteChildElements("YPosition", fathernode, GetType(String))
        WriteChildElements("LabelXPosition", fathernode, GetType(String))
        WriteChildElements("LabelYPosition", fathernode, GetType(String))
        WriteChildElements("RotationFlipType", fathernode, GetType(Double))
    End Sub

    ''' <summary>
    ''' Chooses connection elements by exact type equality, so a subclass of a listed type gets
    ''' none. Each connection is a pair: the name as String and its At position as Integer. For
    ''' example a Tee or HorizontalSeparator gets Upstream, Branchstream and Downstream pairs, while
    ''' a FlareTip, ReliefValve or ControlValve gets only the Upstream pair.
    ''' </summary>
    Protected Overridable Sub WriteConnectionInfor(ByVal fathernode As XmlElement, type As Type)
        If type.Equals(GetType(Pipe)) OrElse type.Equals(GetType(Tee)) OrElse type.Equals(GetType(VerticalSeparator)) _
            OrElse type.Equals(GetType(HorizontalSeparator)) OrElse type.Equals(GetType(FlowBleed)) OrElse type.Equals(GetType(OrificePlate)) _
            OrElse type.Equals(GetType(Connector)) OrElse type.Equals(GetType(FlareTip)) OrElse type.Equals(GetType(ReliefValve)) OrElse type.Equals(GetType(ControlValve)) Then
            WriteChildElements("UpstreamConnection", fathernode, GetType(String))
            WriteChildElements("UpstreamConnectionAt", fathernode, GetType(Integer))
        End If

        If type.Equals(GetType(Tee)) OrElse type.Equals(GetType(HorizontalSeparator)) Then
            WriteChildElements("BranchstreamConnection", fathernode, GetType(String))
            WriteChildElements("BranchstreamConnectionAt", fathernode, GetType(Integer))
        End If

        If type.Equals(GetType(Connector)) OrElse type.Equals(GetType(FlowBleed)) OrElse type.Equals(GetType(Pipe)) OrElse type.Equals(GetType(Tee)) OrElse type.Equals(GetType(OrificePlate)) _
            OrElse type.Equals(GetType(VerticalSeparator)) OrElse type.Equals(GetType(HorizontalSeparator)) Then
            WriteChildElements("DownstreamConnection", fathernode, GetType(String))
            WriteChildElements("DownstreamConnectionAt", fathernode, GetType(Integer))
        End If
    End Sub

    ''' <summary>
    ''' Carries the ObjectName attribute over from the source node to the new contained node; an
    ''' override can copy more.
    ''' </summary>
    Public Overridable Sub HandleContainedChildNode(SourceNode As XElement, newNode As XElement)
        Dim objName As String = XmlUtility.GetAttributeValue(SourceNode, Common.en_Attribute.ObjectName.ToString())
        XmlUtility.SetAttributeValue(newNode, Common.en_Attribute.ObjectName.ToString(), objName)
    End Sub

    'make the definition file as an Xdocument for Link
    Public Sub GetDefXML(strDefFileName As String)
        ' GetFullPath resolves a relative name against the process's current directory before
        ' loading, and a missing or malformed file throws from XDocument.Load.
        mDefDocument = XDocument.Load(System.IO.Path.GetFullPath(strDefFileName))
    End Sub

    Public Function IsContained(node As XmlNode) As Boolean
        ' Compares the Contained attribute to the Yes name, case-sensitively. The node must carry
        ' that attribute, since the indexer returns Nothing when it is absent.
        Return node.Attributes(Common.en_Attribute.Contained.ToString()).Value.Equals(Common.en_YesNo.Yes.ToString())
    End Function

    Public Sub SetAttribute(node As XmlNode, strName As String, strValue As String)
        ' The attribute must already exist, because this sets Value on the looked-up attribute
        ' rather than creating it. Inside the class, calls that pass an XmlElement bind to the
        ' private overload instead, which can create it.
        node.Attributes.Item(strName).Value = strValue
    End Sub

    Public Function GetAttribute(node As XmlNode, strName As String) As String
        Dim item As XmlAttribute = node.Attributes(strName)
        ' A missing attribute yields NoAttributes rather than Nothing, so callers can compare the
        ' result without a null check.
        If item Is Nothing Then Return NoAttributes

        Return item.Value
    End Function
    '' original method
    Protected Sub WriteBIPChildElements(fathernode As XmlElement)
        '' <PropertyPackage>SRK</PropertyPackage>
        '' <BinComp1>METHANE</BinComp1>
        '' <BinComp2>WATER</BinComp2>
        '' <Kij12>1.05757</Kij12>
        '' <Kij21>1.05757</Kij21>

        WriteChildElements("PropPkg", fathernode, GetType(String))
        WriteChildElements("Comp1", fathernode, GetType(String))
        WriteChildElements("Comp2", fathernode, GetType(String))
        ' The Kij values are passed as String like the names, so WriteChildElementAttributes gets
        ' no numeric type for them.
        WriteChildElements("Kij12", fathernode, GetType(String))
        WriteChildElements("Kij21", fathernode, GetType(String))
    End Sub

    ''Write Elements
    Protected Sub WriteElements(ByVal p As Reflection.PropertyInfo, ByVal oldp As Reflection.PropertyInfo, ByVal fathernode As XmlElement)
        ''Write primitive types, Implementing IConvertible interface, String is an exception
        If p.PropertyType.IsValueType _
            Or p.PropertyType.Equals(GetType(String)) _
            Or (p.PropertyType.IsClass AndAlso p.PropertyType.IsSubclassOf(GetType(SimVarBase))) Then
            '' 2.0	Output XML: Operating Conditions will be written into XML as well as Fixed Conditions
            '' 14.0 Output XML:  Output XML content issues.
            WritePropertyElements(p, oldp, fathernode)
            ''Including SourceData, CurveHeader, Curve, CurvePoint
        ElseIf p.PropertyType.IsGenericType Then
            ' Any generic type that is not a value type lands here, but only properties named
            ' SourceData, Curves or Points produce output. A Nullable value type never reaches
            ' this branch because IsValueType catches it first.
            WriteDictionaryPropertyElements(p, oldp, fathernode)
        ElseIf p.PropertyType.IsClass AndAlso Not p.PropertyType.IsSubclassOf(GetType(SimVarBase)) Then
            ' Remaining reference types, with SimVarBase subclasses already taken above. A type
            ' that is none of value type, String, generic or class, such as an interface, writes
            ' nothing.
            WriteClassPropertyElements(p, oldp, fathernode)
        End If
    End Sub

    ''' <summary>
    ''' Writes the SourceData element cached by CacheSourceData; with nothing cached it returns
    ''' without writing.
    ''' </summary>
    Protected Sub CreateSourceData()
        If mDicSourceData Is Nothing Then Return
        ' Keys 0 to 3 must match the order CacheSourceData uses, or the casts fail.
        Dim sourceNode As XmlElement = CType(mDicSourceData.Item(0), XmlElement)
        Dim typeName As String = CType(mDicSourceData.Item(1), String)
        Dim oldp As Reflection.PropertyInfo = CType(mDicSourceData.Item(2), Reflection.PropertyInfo)
        Dim pis() As Reflection.PropertyInfo = CType(mDicSourceData.Item(3), Reflection.PropertyInfo())
        ' AppendNewNode adds at the end of the cached father, so the SourceData element follows
        ' any children appended to that father after the cache call.
        Dim fathernode As XmlElement = AppendNewNode(sourceNode, typeName)
        ' The item tag comes from the owner property's reflected type, and Contained is Yes to
        ' match the True passed to WriteLoopingElements.
        WriteElementAttributes(fathernode, typeName, oldp.ReflectedType.Name, Common.en_YesNo.Yes.ToString())
        WriteLoopingElements(pis, oldp, fathernode, True)
        ' Clearing the cache makes a second call do nothing, so the element is written once.
        mDicSourceData = Nothing
    End Sub

    ''' <summary>
    ''' Records the write and returns False when the property type is exactly SourceData, which
    ''' tells the caller to skip it now; a derived type does not match. Only one write can be
    ''' pending, so a second SourceData met before CreateSourceData replaces the first.
    ''' </summary>
    Protected Function CacheSourceData(ByVal fathernode As XmlElement, ByVal p As Reflection.PropertyInfo, ByVal oldp As Reflection.PropertyInfo, ByVal pis() As Reflection.PropertyInfo) As Boolean
        If p.PropertyType.Equals(GetType(SourceData)) Then
            mDicSourceData = New Dictionary(Of Integer, Object)
            mDicSourceData.Add(0, fathernode)
            mDicSourceData.Add(1, p.PropertyType.Name)
            mDicSourceData.Add(2, oldp)
            mDicSourceData.Add(3, pis)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Curve counterpart of CreateSourceData. The new node is named after the cached property,
    ''' which is Curves when WriteDictionaryPropertyElements cached it, and that name routes its
    ''' property writes to the curve branch of WritePropertyElements.
    ''' </summary>
    Protected Sub CreateCurve()
        If mDicCurve Is Nothing Then Return
        Dim sourceNode As XmlElement = CType(mDicCurve.Item(0), XmlElement)
        Dim p As Reflection.PropertyInfo = CType(mDicCurve.Item(1), Reflection.PropertyInfo)
        Dim oldp As Reflection.PropertyInfo = CType(mDicCurve.Item(2), Reflection.PropertyInfo)
        Dim pis() As Reflection.PropertyInfo = CType(mDicCurve.Item(3), Reflection.PropertyInfo())
        Dim fathernode As XmlElement = AppendNewNode(sourceNode, p.Name)
        ' Unlike CreateSourceData, the object name is the father's element name and the item tag
        ' comes from the cached property's own reflected type.
        WriteElementAttributes(fathernode, sourceNode.Name, p.ReflectedType.Name, Common.en_YesNo.Yes.ToString())
        WriteLoopingElements(pis, oldp, fathernode, True)
        ' Cleared so the same curve cannot be written twice.
        mDicCurve = Nothing
    End Sub

    ''' <summary>
    ''' Replaces any pending curve unconditionally, so only the last Curves property met before
    ''' CreateCurve is written.
    ''' </summary>
    Protected Sub CacheCurve(ByVal fathernode As XmlElement, ByVal p As Reflection.PropertyInfo, ByVal oldp As Reflection.PropertyInfo, ByVal pis() As Reflection.PropertyInfo)
        mDicCurve = New Dictionary(Of Integer, Object)
        mDicCurve.Add(0, fathernode)
        mDicCurve.Add(1, p)
        mDicCurve.Add(2, oldp)
        mDicCurve.Add(3, pis)
    End Sub

    ''' <summary>
    ''' Every child element goes through here: the element is appended under the father, then the
    ''' derived class fills its attributes from the name, type and property.
    ''' </summary>
    Protected Sub WriteChildElements(strName As String, ByVal fathernode As XmlElement, type As Type, Optional p As Reflection.PropertyInfo = Nothing)
        Dim newnode As XmlElement = AppendNewNode(fathernode, strName)
        WriteChildElementAttributes(strName, newnode, type, p)
    End Sub

    Protected Function AppendNewNode(ByVal fathernode As XmlElement, newnodename As String) As XmlElement
        ' CreateElement on mDefDoc ties the node to that document, and System.Xml rejects
        ' appending it to a father owned by another document.
        Dim newnode As XmlElement = mDefDoc.CreateElement(newnodename)
        fathernode.AppendChild(newnode)
        Return newnode
    End Function

    Protected Function IsExportOrImport(ByVal node As XmlNode) As Boolean
        ' A missing attribute gives NoAttributes, which is not the Yes name, so this overload
        ' returns False instead of failing.
        Return GetAttribute(node, strExportOrImport).Equals(Common.en_YesNo.Yes.ToString())
    End Function

    Public Function IsExportOrImport(ByVal node As XElement) As Boolean
        ' Trims surrounding whitespace before comparing, unlike the XmlNode overload. The
        ' attribute must exist, because Attribute returns Nothing when it is absent.
        Return node.Attribute(strExportOrImport).Value.Trim().Equals(Common.en_YesNo.Yes.ToString())
    End Function

    ''' <summary>
    ''' Rewrites an Offset expression in place: spaces are removed, each %token is replaced by an
    ''' index, then the arithmetic on each side of the first comma is evaluated. For example, with
    ''' m_IndexCurve 2 and m_IndexCurvePt 5, "%i * 3, %j + 1" becomes "2*3,5+1" and then "6,6".
    ''' </summary>
    Protected Sub ParseOffset(ByRef strvalue As String)
        ' Operations in attribute "Offset" don't support "%1" "%10." Last Modified: Oct 17, 2017
        'The same issue exists in SR 757
        'This suggestion  is to be implemented in the latest release, 36.0
        'Fix the utility that converts Database-bound XML to XML files for Export-Import so that it is in compliance with latest XML format. This is to address below two observations from execution of utility, and the same is attached for your reference: ,
        ' ResolvePositionFld, appears when the utility tries to resolve any variable in the "Offset" attribute, when value is “%1”. This should be fixed.
        ' ParseOffset, appears when the offset value is “%10,%10 “ while exporting the XML file. This should be implemented to resolve Array1D and Array2D.
        Dim strOffset As String

        strOffset = XMLStripSpaces(strvalue)
        Dim pos As Integer
        pos = InStr(strOffset, "%")
        Dim nodeIndex As Integer = m_IndexCurve
        Dim strReplaced As String
        While (pos)
            ' The token is only the run of letters right after the %, so "%i2" replaces just "%i".
            ' Replace changes every occurrence of that token, so a token used twice gets the same
            ' index both times.
            strReplaced = XMLExtractToken(Right(strOffset, Len(strOffset) - pos))
            strReplaced = "%" + strReplaced
            strOffset = Replace(strOffset, strReplaced, nodeIndex)
            pos = InStr(strOffset, "%")
            ' After the first pass, every further token takes the curve point index.
            nodeIndex = m_IndexCurvePt
        End While
        ' Only the first comma splits the text; anything after it, commas included, goes to
        ' XMLDoMaths as one right-hand part.
        pos = InStr(strOffset, ",")
        If pos = 0 Then
            strOffset = XMLDoMaths(strOffset)
        Else
            Dim strLeft As String = Left(strOffset, pos - 1)
            Dim strRight As String = Right(strOffset, Len(strOffset) - pos)
            strLeft = XMLDoMaths(strLeft)
            strRight = XMLDoMaths(strRight)
            strOffset = strLeft + "," + strRight
        End If

        strvalue = strOffset
    End Sub

    Protected Function GetClassName(ByVal defxmlnode As XmlNode, bWizard As Boolean) As String
        ' Looks up the element name in GetAllNodeTypes, so a derived class must override that
        ' function: the base returns Nothing, and a name not in the dictionary throws from its
        ' indexer.
        Return GetAllNodeTypes(bWizard).Item(defxmlnode.Name).FullName
    End Function

    Protected Overridable Function GetAllNodeTypes(bWizard As Boolean) As Dictionary(Of String, Type)
        Return Nothing
    End Function
#Region "Get"
    ''' <summary>
    ''' When the element has other attributes but not this one, XmlElement.GetAttribute returns an
    ''' empty string, so NoAttributes means the element has no attributes at all. The same holds for
    ''' every getter in this region.
    ''' </summary>
    Protected Function GetLengthAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.Length.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetTypeAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.Type.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetDataByAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.DataBy.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetPerItemAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.PerItem.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetStartAtAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.StartAt.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetValueAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.Value.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetObjectNameAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.ObjectName.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetItemTagAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.ItemTag.ToString())
        Else
            Return NoAttributes
        End If
    End Function

    Protected Function GetOffsetAttribute(ByVal node As XmlElement) As String
        If node.HasAttributes Then
            Return node.GetAttribute(Common.en_Attribute.Offset.ToString())
        Else
            Return NoAttributes
        End If
    End Function
#End Region

#Region "Set"
    ''' <summary>
    ''' These setters pass an XmlElement, so they bind to the private SetAttribute overload at the
    ''' end of the class, which creates the attribute when needed and passes Nothing for -32767.
    ''' </summary>
    Protected Sub SetExportAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Export.ToString(), strValue)
    End Sub

    Protected Sub SetImportAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Import.ToString(), strValue)
    End Sub

    Protected Sub SetContainedAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Contained.ToString(), strValue)
    End Sub

    Protected Sub SetNameAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Name.ToString(), strValue)
    End Sub

    Protected Sub SetLengthAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Length.ToString(), strValue)
    End Sub

    Protected Sub SetValueAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Value.ToString(), strValue)
    End Sub

    Protected Sub SetOffsetAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Offset.ToString(), strValue)
    End Sub

    Protected Sub SetDataByAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.DataBy.ToString(), strValue)
    End Sub

    Protected Sub SetPerItemAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.PerItem.ToString(), strValue)
    End Sub

    Protected Sub SetStartAtAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.StartAt.ToString(), strValue)
    End Sub

    Protected Sub SetItemTagAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.ItemTag.ToString(), strValue)
    End Sub

    Protected Sub SetTypeAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.Type.ToString(), strValue)
    End Sub

    Protected Sub SetObjectNameAttribute(ByVal node As XmlElement, ByVal strValue As String)
        SetAttribute(node, Common.en_Attribute.ObjectName.ToString(), strValue)
    End Sub
#End Region

    ''' <summary>
    ''' Treats Nothing and the text -32767 as no value and returns an empty string; for example the
    ''' Integer -32767 gives "", while -32766 gives "-32766".
    ''' </summary>
    Protected Function GetCorrectString(ByVal objOld As Object) As String
        If (objOld Is Nothing OrElse String.Compare(objOld.ToString(), "-32767", True) = 0) Then
            Return String.Empty
        Else
            Return objOld.ToString()
        End If
    End Function

    Protected Function Access32ProgID() As String
        Return "Access32ComServer.Application"
    End Function

#Region "Private function"
    ''' <summary>
    ''' Chooses how one simple property becomes child elements. The checks run in order, so the
    ''' attribute-marked case wins over the Fraction and curve cases.
    ''' </summary>
    Private Sub WritePropertyElements(p As Reflection.PropertyInfo, oldp As Reflection.PropertyInfo, fathernode As XmlElement)
        '' be of SourceData. 0        20	Import XML: Use SourceName instead of SegmentName for import of the phase file.
        Dim propName As String = p.Name

        ' Under a Phase owner, SourceName is written as SegmentName, and the renamed text is what
        ' every branch below uses.
        If propName.Equals("SourceName") AndAlso oldp.PropertyType.Equals(GetType(Phase)) Then
            propName = "SegmentName"
        End If

        ' A property marked with OneDimensionArrayWithTwoAttribute gives two elements, so a
        ' property X is written as UpstreamX and DownstreamX with the same type and PropertyInfo.
        If Attribute.IsDefined(p, GetType(OneDimensionArrayWithTwoAttribute)) Then
            WriteChildElements(strName:="Upstream" + propName, fathernode:=fathernode, type:=p.PropertyType, p:=p)
            WriteChildElements(strName:="Downstream" + propName, fathernode:=fathernode, type:=p.PropertyType, p:=p)
        ElseIf propName.Equals("Fraction") AndAlso p.DeclaringType.Equals(GetType(Composition)) Then
            ' Matches by DeclaringType, so a Fraction inherited by a subclass of Composition still
            ' takes this branch, while one declared on another type does not.
            WriteFractionChildElements(strName:=propName, fathernode:=fathernode, type:=p.PropertyType, p:=p)
            '' .0	XML Enhancement: Export/ Import- Add Curves File type: Proposed new structure of Curve header and Curve Point data items
        ElseIf fathernode.Name.Equals("Curves") Then
            ' The father's element name selects the curve writers, not the property: CreateCurve
            ' names its node after the cached Curves property, and WriteDictionaryPropertyElements
            ' appends Points nodes.
            WriteCurveChildElements(propName, fathernode, p.PropertyType, p:=p)
        ElseIf fathernode.Name.Equals("Points") Then
            WriteCurvePtChildElements(propName, fathernode, p.PropertyType, p:=p)
        Else
            WriteChildElements(propName, fathernode, p.PropertyType, p:=p)
        End If
    End Sub
    ''' <summary>
    ''' Handles generic properties by name only; any other name falls through without writing
    ''' anything.
    ''' </summary>
    Private Sub WriteDictionaryPropertyElements(ByVal p As Reflection.PropertyInfo, ByVal oldp As Reflection.PropertyInfo, ByVal fathernode As XmlElement)
        Dim pis() As Reflection.PropertyInfo

        If p.Name.Equals("SourceData") Then
            ' The SourceData type is found by name in an assembly named after the declaring
            ' namespace. That assembly must load by that name and hold a type
            ' Namespace.SourceData; otherwise Load throws or GetType returns Nothing.
            pis = Reflection.Assembly.Load(p.ReflectedType.Namespace).GetType(p.ReflectedType.Namespace + "." + p.Name).GetProperties()
            Dim newnode As XmlElement = AppendNewNode(fathernode, p.Name)
            ' Written with item tag Source and Contained No, and its children are looped as not
            ' contained, unlike the cached path in CreateSourceData, which uses Yes.
            WriteElementAttributes(newnode, p.Name, "Source", Common.en_YesNo.No.ToString())
            WriteLoopingElements(pis, oldp, newnode, False)
        ElseIf p.Name.Equals("Curves") Then
            Dim objAssembly = Reflection.Assembly.Load(p.ReflectedType.Namespace)
            ' Curves are not written here: the DpCurve property list is cached for CreateCurve.
            pis = GetType(DpCurve).GetProperties()
            CacheCurve(fathernode, p, oldp, pis)
        ElseIf p.Name.Equals("Points") Then
            '' .0	XML Enhancement: Export/ Import- Add Curves File type: Proposed new structure of Curve header and Curve Point data items
            Dim objAssembly = Reflection.Assembly.Load(p.ReflectedType.Namespace)
            pis = GetType(DpCurvePt).GetProperties()
            Dim newNode As XmlElement = AppendNewNode(fathernode, p.Name)
            ' The object name is the father's element name. CurveDataPointNo is written before the
            ' DpCurvePt properties, so it comes first in each Points element.
            WriteElementAttributes(newNode, fathernode.Name, p.ReflectedType.Name, Common.en_YesNo.Yes.ToString())
            WriteCurvePtChildElements("CurveDataPointNo", newNode, GetType(Integer))
            WriteLoopingElements(pis, oldp, newNode, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes a nested class property as one element whose name and attributes depend on the owning
    ''' types. A SourceData property is only cached here.
    ''' </summary>
    Private Sub WriteClassPropertyElements(p As Reflection.PropertyInfo, oldp As Reflection.PropertyInfo, fathernode As XmlElement)
        Dim contained As Boolean = False
        Dim objAssembly = Reflection.Assembly.Load(p.ReflectedType.Namespace)
        ' The property's type is reloaded by full name from the namespace-named assembly to get
        ' its properties. oldp must not be Nothing, because the branches below read
        ' oldp.ReflectedType.
        Dim pis() As Reflection.PropertyInfo = objAssembly.GetType(p.PropertyType.FullName).GetProperties()

        ' CacheSourceData returns False for SourceData, which skips the whole block.
        If CacheSourceData(fathernode, p, oldp, pis) Then
            Dim newNode As XmlElement
            ' A Composition held by a Phase is written as CompResults; every other class keeps its
            ' type name.
            If objAssembly.GetType(p.ReflectedType.FullName).Equals(GetType(Phase)) _
                AndAlso objAssembly.GetType(p.PropertyType.FullName).Equals(GetType(Composition)) Then
                newNode = AppendNewNode(fathernode, "CompResults")
            Else
                newNode = AppendNewNode(fathernode, p.PropertyType.Name)
            End If

            ' Under a Pipe owner the object name is the father's element name, whatever the checks
            ' on oldp below would give.
            If objAssembly.GetType(p.ReflectedType.FullName).Equals(GetType(Pipe)) Then
                WriteElementAttributes(newNode, fathernode.Name, oldp.ReflectedType.Name, Common.en_YesNo.Yes.ToString())
                '' Case scenario
                contained = True
                '' 16.0	Output XML: Output XML should not include Scenario item. 
                '' Scenario data is not exported to Output XML file.
            Else
                ' The choice below rests on oldp's reflected type: Scenario, Result, or anything
                ' else.
                If objAssembly.GetType(oldp.ReflectedType.FullName).Equals(GetType(Scenario)) Then
                    WriteElementAttributes(newNode, p.PropertyType.Name, "Source", Common.en_YesNo.Yes.ToString())
                    contained = True
                ElseIf objAssembly.GetType(oldp.ReflectedType.FullName).Equals(GetType(Result)) Then
                    ' Under a Result only Phase and Composition get attributes. Any other class
                    ' property is still appended and looped, with contained False, but
                    ' WriteElementAttributes is not called.
                    If objAssembly.GetType(p.PropertyType.FullName).Equals(GetType(Phase)) Then
                        WriteElementAttributes(newNode, p.PropertyType.Name, oldp.ReflectedType.Name, Common.en_YesNo.No.ToString())
                    ElseIf objAssembly.GetType(p.PropertyType.FullName).Equals(GetType(Composition)) Then
                        WriteElementAttributes(newNode, "CompResults", oldp.ReflectedType.Name, Common.en_YesNo.No.ToString())
                    End If
                    contained = False
                Else
                    WriteElementAttributes(newNode, p.PropertyType.Name, oldp.ReflectedType.Name, Common.en_YesNo.Yes.ToString())
                    contained = True
                End If
            End If

            ' contained matches the Yes or No passed to WriteElementAttributes in each branch, and
            ' it is False only under a Result owner.
            WriteLoopingElements(pis, oldp, newNode, contained)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the space character (code 32); tabs and other whitespace stay. An empty input
    ''' returns Nothing, not an empty string.
    ''' </summary>
    Private Function XMLStripSpaces(ByVal inpstr As String) As String
        Dim i As Integer
        Dim tstr As String
        tstr = Nothing
        For i = 1 To Len(inpstr)
            If Asc(Mid(inpstr, i, 1)) <> 32 Then
                tstr = tstr + Mid(inpstr, i, 1)
            End If
        Next i
        XMLStripSpaces = tstr
    End Function
    ''' <summary>
    ''' Returns the leading run of ASCII letters and stops at the first other character, so "ab1*2"
    ''' gives "ab" and "1*2" gives Nothing.
    ''' </summary>
    Private Function XMLExtractToken(ByVal inpstr As String) As String
        '' Operations in attribute "Offset" don't support "%1" "%10." Last Modified: Oct 17, 2017
        '' This suggestion  is to be implemented in the latest release, 36.0
        '' Fix the utility that converts Database-bound XML to XML files for Export-Import so that it is in compliance with latest XML format. This is to address below two observations from execution of utility, and the same is attached for your reference: ,
        '' ResolvePositionFld, appears when the utility tries to resolve any variable in the "Offset" attribute, when value is “%1”. This should be fixed.
        '' ParseOffset, appears when the offset value is “%10,%10 “ while exporting the XML file. This should be implemented to resolve Array1D and Array2D.
        Dim i, asn As Integer
        Dim tstr As String
        tstr = Nothing
        For i = 1 To Len(inpstr)
            asn = Asc(Mid(inpstr, i, 1))
            If (asn >= Asc("A") And asn <= Asc("Z")) Or (asn >= Asc("a") And asn <= Asc("z")) Then
                tstr = tstr + Chr(asn)
            Else
                Exit For
            End If
        Next i
        XMLExtractToken = tstr
    End Function
    ''' <summary>
    ''' Evaluates + - * / with * and / first, leftmost first within each group. Each pass finds an
    ''' operator with XMLGetSymbol, reads the number on each side and splices the result back into
    ''' the text until no operator is left. For example "5-3*2" becomes "5-6" and then "-1". Any
    ''' other character inside an operand being read, or any exception, yields an empty string.
    ''' </summary>
    Private Function XMLDoMaths(ByVal inpstr As String) As String
        Try
            Dim hival, loval As Double
            Dim ascCode, sym, symChar, hi, lo As Integer
            Dim fstr, ostr, nstr As String
            sym = XMLGetSymbol(inpstr, symChar)
            Do While sym
                fstr = Nothing
                ' The left operand is read backwards, so fstr is built reversed and flipped with
                ' StrReverse. A minus is kept as a sign only at the start of the text or right
                ' after another operator.
                If sym > 1 Then
                    For hi = sym - 1 To 1 Step -1
                        ascCode = Asc(Mid(inpstr, hi, 1))
                        If (ascCode = Asc(".")) Or (ascCode >= Asc("0") And ascCode <= Asc("9")) Then
                            fstr = fstr + Chr(ascCode)
                        ElseIf ascCode = Asc("-") Then
                            ' This code should check if the - is a minus sign and not a negative number sign!
                            If hi > 1 Then
                                Dim asc2 As Integer
                                asc2 = Asc(Mid$(inpstr, hi - 1, 1))
                                If (asc2 = Asc("*")) Or (asc2 = Asc("+")) Or (asc2 = Asc("-")) Or (asc2 = Asc("/")) Then
                                    fstr = fstr + Chr(ascCode)
                                Else
                                    Exit For
                                End If
                            Else
                                fstr = fstr + Chr(ascCode)
                            End If
                        ElseIf (ascCode = Asc("*")) Or (ascCode = Asc("+")) Or (ascCode = Asc("/")) Then
                            Exit For
                        Else
                            XMLDoMaths = String.Empty
                            Exit Function
                        End If
                    Next
                    ' After Exit For, hi sits on the stopping character, and after a full loop it
                    ' is 0; adding 1 puts it on the first character of the left operand in both
                    ' cases.
                    hi = hi + 1
                    loval = Val(StrReverse(fstr))
                Else
                    loval = 0
                End If
                fstr = Nothing
                ' Right operand: a minus directly after the operator is a sign, and any later
                ' operator ends the operand, with lo stepped back to the operand's last character.
                If sym < Len(inpstr) Then
                    For lo = sym + 1 To Len(inpstr)
                        ascCode = Asc(Mid(inpstr, lo, 1))
                        If (ascCode = Asc(".")) Or (ascCode >= Asc("0") And ascCode <= Asc("9")) Then
                            fstr = fstr + Chr(ascCode)
                        ElseIf (ascCode = Asc("*")) Or (ascCode = Asc("+")) Or (ascCode = Asc("-")) Or (ascCode = Asc("/")) Then
                            If (ascCode = Asc("-")) And (lo = sym + 1) Then
                                fstr = fstr + Chr(ascCode)
                            Else
                                lo = lo - 1
                                Exit For
                            End If
                        Else
                            XMLDoMaths = String.Empty
                            Exit Function
                        End If
                    Next
                    hival = Val(fstr)
                Else
                    hival = 0
                End If
                ' hival holds the right operand and loval the left, so subtraction and division
                ' compute loval minus or over hival. Dividing by zero gives an infinite Double
                ' rather than an exception.
                Select Case symChar
                    Case Asc("*")
                        hival = hival * loval
                    Case Asc("+")
                        hival = hival + loval
                    Case Asc("-")
                        hival = loval - hival
                    Case Asc("/")
                        hival = loval / hival
                End Select
                ' Invariant culture keeps a dot as the decimal separator, which Val reads back on
                ' the next pass whatever the current culture.
                nstr = hival.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' When the right scan ran to the end, lo is one past the text and Mid returns only
                ' the rest, so Len(ostr) is still the true length of the replaced operation.
                ostr = Mid(inpstr, hi, lo - hi + 1)
                ' Only the operation text found at hi is swapped for its result.
                inpstr = Left(inpstr, hi - 1) + nstr + Mid(inpstr, hi + Len(ostr))
                sym = XMLGetSymbol(inpstr, symChar)
            Loop
            XMLDoMaths = inpstr
        Catch ex As Exception
            XMLDoMaths = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the position of the first * or /, or failing that of the first + or -, and sets sym
    ''' to its character code; 0 means none. Scanning starts at position 2, so a leading minus is
    ''' read as a sign: in "-1+2" it finds the + at position 3.
    ''' </summary>
    Private Function XMLGetSymbol(ByVal inpstr As String, ByRef sym As Integer) As Integer
        Dim i, asn As Integer
        For i = 2 To Len(inpstr)
            asn = Asc(Mid(inpstr, i, 1))
            If (asn = Asc("*")) Or (asn = Asc("/")) Then
                sym = asn
                Return i
            End If
        Next i
        For i = 2 To Len(inpstr)
            asn = Asc(Mid(inpstr, i, 1))
            If (asn = Asc("+")) Or (asn = Asc("-")) Then
                sym = asn
                Return i
            End If
        Next i
        Return 0
    End Function
    Protected Sub RaiseProgressEvent(value As String)
        RaiseEvent ProgressEvent(value)
    End Sub

    Protected Sub RaiseItemEvent(value As String)
        RaiseEvent ItemEvent(value)
    End Sub

    Private Sub SetAttribute(node As XmlElement, ByVal strName As String, ByVal strValue As String)
        ' The text -32767 is stored by passing Nothing as the value; any other value is set as
        ' given, and XmlElement.SetAttribute creates the attribute when it is missing.
        If (String.Compare(strValue, "-32767", True) = 0) Then
            node.SetAttribute(strName, Nothing)
        Else
            node.SetAttribute(strName, strValue)
        End If
    End Sub

#End Region
#End Region
End Class
