' Stand-in for the host's packet types (UCClient.dll): dbPacket, Connection, dbFilter, dbValues,
' dbResult and UCDatabase, with only the members that devSip calls.
Imports Newtonsoft.Json.Linq

Namespace UCClient

    ''' <summary>
    ''' An XML element addressed by paths such as "Call\CallerContact\Tel". Names match ignoring
    ''' case; a leading "\" starts at the document root. A packet without element is not Valid:
    ''' New dbPacket() has none until a value is written, which makes it a "Packet".
    ''' </summary>
    Public Class dbPacket
        Implements IEnumerable

        Protected m_Element As XmlElement
        Public ToStringName As String = ""

        Public Sub New()
        End Sub

        Public Sub New(sName As String)
            Dim doc As New XmlDocument
            m_Element = doc.CreateElement(EncodeName(If(Len(sName) = 0, "Packet", sName)))
            doc.AppendChild(m_Element)
        End Sub

        ''' <summary>sValues is "Key=Value,Key2=Value2"; keys may be paths.</summary>
        Public Sub New(sName As String, sValues As String)
            Me.New(sName)
            For Each sPair As String In Split(sValues, ",")
                If InStr(sPair, "=") > 0 Then Value(Left(sPair, InStr(sPair, "=") - 1)) = Mid(sPair, InStr(sPair, "=") + 1)
            Next
        End Sub

        Public Sub New(xElement As XmlElement)
            m_Element = xElement
        End Sub

        Public Sub New(xPacket As dbPacket)
            m_Element = If(xPacket Is Nothing, Nothing, xPacket.m_Element)
        End Sub

        Public ReadOnly Property Element As XmlElement
            Get
                Return m_Element
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean
            Get
                Return m_Element IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(m_Element Is Nothing, "", XmlConvert.DecodeName(m_Element.Name))
            End Get
        End Property

        Public Property Id As String
            Get
                Return Value("Id")
            End Get
            Set(value As String)
                Me.Value("Id") = value
            End Set
        End Property

        Private Shared Function EncodeName(sName As String) As String
            Return XmlConvert.EncodeLocalName(sName)
        End Function

        Private Shared Function FindChild(xParent As XmlNode, sName As String) As XmlElement
            For Each xNode As XmlNode In xParent.ChildNodes
                If TypeOf xNode Is XmlElement AndAlso String.Equals(xNode.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return xNode
            Next
            Return Nothing
        End Function

        ''' <summary>Finds the element at sPath, creating the missing ones when bCreate.</summary>
        Private Function Find(sPath As String, bCreate As Boolean) As XmlElement
            If m_Element Is Nothing AndAlso bCreate Then m_Element = New dbPacket("Packet").m_Element
            If m_Element Is Nothing Then Return Nothing
            Dim xNode As XmlNode = m_Element
            If Left(sPath, 1) = "\" Then xNode = m_Element.OwnerDocument : sPath = Mid(sPath, 2)
            If Len(sPath) = 0 Then Return m_Element
            For Each sPart As String In Split(sPath, "\")
                Dim xChild As XmlElement = FindChild(xNode, EncodeName(sPart))
                If xChild Is Nothing Then
                    If Not bCreate OrElse TypeOf xNode Is XmlDocument Then Return Nothing
                    xChild = m_Element.OwnerDocument.CreateElement(EncodeName(sPart))
                    xNode.AppendChild(xChild)
                End If
                xNode = xChild
            Next
            Return xNode
        End Function

        ''' <summary>
        ''' The text at sPath, or vDefault ("" when none) where the path is absent or empty.
        ''' Writing "" or Nothing removes the element.
        ''' </summary>
        Default Public Property Value(sPath As String, Optional vDefault As Object = Nothing) As Object
            Get
                Dim xNode As XmlElement = Find(sPath, False)
                If xNode Is Nothing OrElse Len(xNode.InnerText) = 0 Then Return If(vDefault, "")
                Return xNode.InnerText
            End Get
            Set(value As Object)
                Dim sValue As String
                If TypeOf value Is Date Then
                    sValue = CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff")
                ElseIf TypeOf value Is dbPacket Then
                    sValue = CType(value, dbPacket).InnerText
                Else
                    sValue = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
                End If
                If Len(sValue) = 0 Then
                    Remove(sPath)
                Else
                    Find(sPath, True).InnerText = sValue
                End If
            End Set
        End Property

        Public Property SubPacket(sPath As String, Optional bCreate As Boolean = False) As dbPacket
            Get
                Return New dbPacket(Find(sPath, bCreate))
            End Get
            Set(value As dbPacket)
                Remove(sPath)
                If value Is Nothing OrElse Not value.Valid Then Exit Property
                Dim xTarget As XmlElement = Find(sPath, True)
                Dim xNew As XmlElement = m_Element.OwnerDocument.CreateElement(xTarget.Name)
                For Each xNode As XmlNode In value.m_Element.ChildNodes
                    xNew.AppendChild(m_Element.OwnerDocument.ImportNode(xNode, True))
                Next
                xTarget.ParentNode.ReplaceChild(xNew, xTarget)
            End Set
        End Property

        ''' <summary>The iIndex-th child element, counting from 1.</summary>
        Public ReadOnly Property SubPacket(iIndex As Integer) As dbPacket
            Get
                Dim lst As List(Of dbPacket) = SubPackets()
                If iIndex < 1 OrElse iIndex > lst.Count Then Return New dbPacket(CType(Nothing, XmlElement))
                Return lst(iIndex - 1)
            End Get
        End Property

        Public Function SubPackets(Optional sName As String = "") As List(Of dbPacket)
            Dim lst As New List(Of dbPacket)
            If m_Element Is Nothing Then Return lst
            For Each xNode As XmlNode In m_Element.ChildNodes
                If TypeOf xNode Is XmlElement AndAlso (Len(sName) = 0 OrElse String.Equals(xNode.Name, EncodeName(sName), StringComparison.OrdinalIgnoreCase)) Then lst.Add(New dbPacket(CType(xNode, XmlElement)))
            Next
            Return lst
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return SubPackets().GetEnumerator()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return SubPackets().Count
            End Get
        End Property

        Public Function HasValue(sPath As String) As Boolean
            Dim xNode As XmlElement = Find(sPath, False)
            Return xNode IsNot Nothing AndAlso Len(xNode.InnerText) > 0
        End Function

        Public Function HasSubPacket(sPath As String) As Boolean
            Return Find(sPath, False) IsNot Nothing
        End Function

        Public Sub Append(xPacket As dbPacket)
            If xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
            Dim xRoot As XmlElement = Find("", True)
            xRoot.AppendChild(xRoot.OwnerDocument.ImportNode(xPacket.m_Element, True))
        End Sub

        Public Sub Remove(sPath As String)
            Dim xNode As XmlElement = Find(sPath, False)
            If xNode IsNot Nothing AndAlso xNode.ParentNode IsNot Nothing AndAlso Not TypeOf xNode.ParentNode Is XmlDocument Then xNode.ParentNode.RemoveChild(xNode)
        End Sub

        ''' <summary>A deep copy in a document of its own, renamed unless sName is "".</summary>
        Public Function Clone(Optional sName As String = "") As dbPacket
            If m_Element Is Nothing Then Return New dbPacket(CType(Nothing, XmlElement))
            Dim oNew As New dbPacket(If(Len(sName) > 0, sName, Name))
            For Each xNode As XmlNode In m_Element.ChildNodes
                oNew.m_Element.AppendChild(oNew.m_Element.OwnerDocument.ImportNode(xNode, True))
            Next
            For Each xAttr As XmlAttribute In m_Element.Attributes
                oNew.m_Element.SetAttribute(xAttr.Name, xAttr.Value)
            Next
            oNew.ToStringName = ToStringName
            Return oNew
        End Function

        ''' <summary>Copies every value of xPacket over this one; bClear empties this one first.</summary>
        Public Sub Merge(xPacket As dbPacket, Optional bClear As Boolean = False)
            If xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
            If bClear AndAlso Valid Then m_Element.RemoveAll()
            For Each oChild As dbPacket In xPacket.SubPackets()
                If oChild.m_Element.SelectSingleNode("*") Is Nothing Then
                    Value(oChild.Name) = oChild.m_Element.InnerText
                Else
                    SubPacket(oChild.Name, True).Merge(oChild)
                End If
            Next
        End Sub

        Public Sub Sort(sField As String, bAscending As Boolean)
            Dim lst As List(Of dbPacket) = SubPackets()
            lst.Sort(Function(a, b) If(bAscending, 1, -1) * String.Compare(CStr(a.Value(sField)), CStr(b.Value(sField)), StringComparison.OrdinalIgnoreCase))
            For Each oChild As dbPacket In lst
                m_Element.AppendChild(oChild.m_Element)
            Next
        End Sub

        Public ReadOnly Property OuterXml As String
            Get
                Return If(m_Element Is Nothing, "", m_Element.OuterXml)
            End Get
        End Property

        Public ReadOnly Property InnerText As String
            Get
                Return If(m_Element Is Nothing, "", m_Element.InnerText)
            End Get
        End Property

        Public Function Attribute(sName As String, Optional sDefault As String = "") As String
            If m_Element Is Nothing OrElse Not m_Element.HasAttribute(sName) Then Return sDefault
            Return m_Element.GetAttribute(sName)
        End Function

        ''' <summary>The children as one JSON object, wrapped in {sName: …} when sName is given.</summary>
        Public Function ToJson(Optional sName As String = "") As String
            Dim o As JToken = ToJToken(m_Element)
            If Len(sName) > 0 Then o = New JObject(New JProperty(sName, o))
            Return o.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Private Shared Function ToJToken(xElement As XmlElement) As JToken
            If xElement Is Nothing Then Return New JObject
            If xElement.SelectSingleNode("*") Is Nothing AndAlso Len(xElement.InnerText) > 0 Then Return New JValue(xElement.InnerText)
            Dim o As New JObject
            For Each xNode As XmlNode In xElement.ChildNodes
                If TypeOf xNode Is XmlElement Then o(XmlConvert.DecodeName(xNode.Name)) = ToJToken(xNode)
            Next
            Return o
        End Function

        ''' <summary>
        ''' JSON to packet: an object's members become elements; the items of an array named N
        ''' become N1, N2…; a root array gives Data1, Data2…; an array in an array gives #1, #2….
        ''' </summary>
        Public Shared Function FromJson(sJson As String) As dbPacket
            Dim oPacket As New dbPacket("Packet")
            Try
                AddJson(oPacket.m_Element, "Data", JToken.Parse(sJson))
            Catch ex As Exception
            End Try
            Return oPacket
        End Function

        Private Shared Sub AddJson(xParent As XmlElement, sName As String, oToken As JToken)
            Select Case oToken.Type
                Case JTokenType.Object
                    For Each oProp As JProperty In CType(oToken, JObject).Properties
                        If oProp.Value.Type = JTokenType.Array Then
                            AddJson(xParent, oProp.Name, oProp.Value)
                        Else
                            Dim xChild As XmlElement = xParent.OwnerDocument.CreateElement(EncodeName(oProp.Name))
                            xParent.AppendChild(xChild)
                            AddJson(xChild, oProp.Name, oProp.Value)
                        End If
                    Next
                Case JTokenType.Array
                    Dim i As Integer = 0
                    For Each oItem As JToken In oToken
                        i += 1
                        Dim xChild As XmlElement = xParent.OwnerDocument.CreateElement(EncodeName(sName & i))
                        xParent.AppendChild(xChild)
                        AddJson(xChild, "#", oItem)
                    Next
                Case JTokenType.Null
                Case Else
                    xParent.InnerText = CStr(CType(oToken, JValue).Value)
            End Select
        End Sub

        Public Overrides Function ToString() As String
            If Len(ToStringName) > 0 Then Return Value(ToStringName)
            Return Name
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is dbPacket AndAlso CType(obj, dbPacket).OuterXml = OuterXml
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return OuterXml.GetHashCode()
        End Function

    End Class

    ''' <summary>One call: a packet with its Id, the engine's HostId and its State.</summary>
    Public Class Connection
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Connection")
        End Sub

        Public Sub New(xPacket As dbPacket)
            MyBase.New(xPacket)
        End Sub

        Public Property HostId As String
            Get
                Return Value("HostId")
            End Get
            Set(value As String)
                Me.Value("HostId") = value
            End Set
        End Property

        Public Property State As String
            Get
                Return Value("State")
            End Get
            Set(value As String)
                Me.Value("State") = value
            End Set
        End Property
    End Class

    ''' <summary>A search filter: one field and its value, or "Key=Value,…".</summary>
    Public Class dbFilter
        Inherits dbPacket

        Public Sub New(sValues As String)
            MyBase.New("Filter", sValues)
        End Sub

        Public Sub New(sField As String, vValue As Object)
            MyBase.New("Filter")
            Value(sField) = vValue
        End Sub
    End Class

    Public Class dbValues
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Values")
        End Sub
    End Class

    ''' <summary>The entities of a result, in order.</summary>
    Public Class dbEntities
        Implements IEnumerable

        Public ReadOnly Packet As dbPacket

        Public Sub New(xPacket As dbPacket)
            Packet = xPacket
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Packet.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Packet.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The outcome of a call: Result (SUCCESS, FAILURE or PENDING), ErrorCode and ErrorText, and
    ''' the packet that came back, whose values the default property reads.
    ''' </summary>
    Public Class dbResult
        Public Packet As dbPacket

        Public Sub New()
            Packet = New dbPacket("Result")
        End Sub

        Public Sub New(sResult As String, xPacket As dbPacket)
            Packet = If(xPacket Is Nothing OrElse Not xPacket.Valid, New dbPacket("Result"), xPacket.Clone(""))
            Packet.Value("Result") = sResult
        End Sub

        Public Sub New(sResult As String, Optional sErrorCode As String = "", Optional sErrorText As String = "")
            Packet = New dbPacket("Result")
            Packet.Value("Result") = sResult
            Packet.Value("ErrorCode") = sErrorCode
            Packet.Value("ErrorText") = sErrorText
        End Sub

        Default Public ReadOnly Property Value(sPath As String, Optional vDefault As Object = Nothing) As Object
            Get
                Return Packet.Value(sPath, vDefault)
            End Get
        End Property

        Public ReadOnly Property Success As Boolean
            Get
                Return UCase(Packet.Value("Result")) = "SUCCESS"
            End Get
        End Property

        Public ReadOnly Property Pending As Boolean
            Get
                Return UCase(Packet.Value("Result")) = "PENDING"
            End Get
        End Property

        Public ReadOnly Property ErrorText As String
            Get
                Return Packet.Value("ErrorText", Packet.Value("Description", Packet.Value("ErrorCode")))
            End Get
        End Property

        Public ReadOnly Property Entities As dbEntities
            Get
                Return New dbEntities(Packet.SubPacket("Entities", True))
            End Get
        End Property

        Public ReadOnly Property FirstEntity As dbPacket
            Get
                Return Packet.SubPacket("Entities", True).SubPacket(1)
            End Get
        End Property
    End Class

    Public Class UCDatabase
        ''' <summary>The root element of an XML text; an invalid packet when it is not XML.</summary>
        Public Shared Function StringToPacket(sXml As String) As dbPacket
            Try
                Dim doc As New XmlDocument
                doc.LoadXml(sXml)
                Return New dbPacket(doc.DocumentElement)
            Catch ex As Exception
                Return New dbPacket(CType(Nothing, XmlElement))
            End Try
        End Function
    End Class

End Namespace
