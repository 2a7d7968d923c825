' Supplies shared helpers for LINQ to XML values: Value and AttributeValue read from or write to
' only the first element of a sequence, CreateAttribute and CreateNamespaceAttribute build
' attributes, and RemoveNamespaceAttributes strips or collects namespace declarations.
' CreateNamespaceAttribute tags each declaration with its XNamespace as an annotation, and
' RemoveNamespaceAttributes acts only on declarations carrying that annotation. The nested closure
' holds the in-scope prefix and namespace arrays and the shared attribute list, so the same
' removal can be applied item by item. Everything here compiles only when the _MyType symbol is
' not "Empty".
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Used by generated code to simplify the overhead of XML Literals. Attempting to use this module directly will void your warranty.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Partial Friend NotInheritable Class InternalXmlHelper
        ''' <summary>
        ''' Private and hidden from IntelliSense, so the class is used only through its shared
        ''' members.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' The getter returns the Value of the first element, or Nothing for an empty sequence; the
        ''' setter writes only the first element and does nothing when the sequence is empty.
        ''' </summary>
        Friend Shared Property Value(ByVal source As Global.System.Collections.Generic.IEnumerable(Of Global.System.Xml.Linq.XElement)) As String
            Get
                For Each e In source
                    Return e.Value
                Next
                Return Nothing
            End Get
            Set(ByVal value As String)
                For Each e In source
                    e.Value = value
                    Exit For
                Next
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the first element's attribute through the XAttribute-to-String
        ''' conversion, which yields Nothing when the attribute is absent; setting Nothing through
        ''' SetAttributeValue removes the attribute.
        ''' </summary>
        Friend Shared Property AttributeValue(ByVal source As Global.System.Collections.Generic.IEnumerable(Of Global.System.Xml.Linq.XElement), ByVal name As Global.System.Xml.Linq.XName) As String
            Get
                For Each e In source
                    Return e.Attribute(name)
                Next
                Return Nothing
            End Get
            Set(ByVal value As String)
                For Each e In source
                    e.SetAttributeValue(name, value)
                    Exit For
                Next
            End Set
        End Property
        ''' <summary>
        ''' Single-element form of the property above; a Nothing source throws on either get or set.
        ''' </summary>
        Friend Shared Property AttributeValue(ByVal source As Global.System.Xml.Linq.XElement, ByVal name As Global.System.Xml.Linq.XName) As String
            Get
                Return source.Attribute(name)
            End Get
            Set(ByVal value As String)
                source.SetAttributeValue(name, value)
            End Set
        End Property
        ''' <summary>
        ''' Returns Nothing instead of letting the XAttribute constructor throw on a null value, so
        ''' a missing value produces no attribute.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend Shared Function CreateAttribute(ByVal name As Global.System.Xml.Linq.XName, ByVal value As Object) As Global.System.Xml.Linq.XAttribute
            If value Is Nothing Then
                Return Nothing
            End If
            Return New Global.System.Xml.Linq.XAttribute(name, value)
        End Function
        ''' <summary>
        ''' The attribute value is the namespace name string, and the XNamespace itself is kept as
        ''' an annotation so RemoveNamespaceAttributes can compare namespaces and recognize
        ''' declarations made here.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend Shared Function CreateNamespaceAttribute(ByVal name As Global.System.Xml.Linq.XName, ByVal ns As Global.System.Xml.Linq.XNamespace) As Global.System.Xml.Linq.XAttribute
            Dim attr = New Global.System.Xml.Linq.XAttribute(name, ns.NamespaceName)
            attr.AddAnnotation(ns)
            Return attr
        End Function

        ''' <summary>
        ''' Dispatches on runtime type: an XElement goes to the element overload, any other
        ''' IEnumerable (a String included) goes to the sequence branch, and Nothing or any other
        ''' object comes back unchanged.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend Shared Function RemoveNamespaceAttributes(ByVal inScopePrefixes() As String, ByVal inScopeNs() As Global.System.Xml.Linq.XNamespace, ByVal attributes As Global.System.Collections.Generic.List(Of Global.System.Xml.Linq.XAttribute), ByVal obj As Object) As Object
            If obj IsNot Nothing Then
                Dim elem = TryCast(obj, Global.System.Xml.Linq.XElement)
                If elem IsNot Nothing Then
                    Return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, elem)
                End If
                Dim enumerable = TryCast(obj, Global.System.Collections.IEnumerable)
                If enumerable IsNot Nothing Then
                    Return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, enumerable)
                End If
            End If
            Return obj
        End Function

        ''' <summary>
        ''' Walks the element's attributes once and, for each annotated namespace declaration,
        ''' either removes it as redundant, leaves it as a rebinding, or moves it into attributes.
        ''' inScopeNs(i) must pair with inScopePrefixes(i) and be at least as long.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend Shared Function RemoveNamespaceAttributes(ByVal inScopePrefixes() As String, ByVal inScopeNs() As Global.System.Xml.Linq.XNamespace, ByVal attributes As Global.System.Collections.Generic.List(Of Global.System.Xml.Linq.XAttribute), ByVal e As Global.System.Xml.Linq.XElement) As Global.System.Xml.Linq.XElement
            If e IsNot Nothing Then
                Dim [as] = e.FirstAttribute
                While [as] IsNot Nothing
                    ' Read before any Remove, because a detached attribute no longer links to its
                    ' siblings and the loop would end early.
                    Dim [next] = [as].NextAttribute
                    If [as].IsNamespaceDeclaration Then
                        Dim ns = [as].Annotation(Of Global.System.Xml.Linq.XNamespace)()
                        Dim lnm = [as].Name.LocalName
                        ' Declarations without an XNamespace annotation are never removed or
                        ' moved.
                        If ns IsNot Nothing Then
                            If inScopePrefixes IsNot Nothing AndAlso inScopeNs IsNot Nothing Then
                                Dim n As Integer = inScopePrefixes.Length - 1
                                For i As Integer = 0 To n
                                    Dim prefix = inScopePrefixes(i)
                                    Dim prefixNs = inScopeNs(i)
                                    ' Example: with prefix p bound in scope to namespace A,
                                    ' xmlns:p for A is removed as a duplicate, while xmlns:p for B
                                    ' stays because it rebinds p; in either case the attribute
                                    ' list is not consulted.
                                    If lnm.Equals(prefix) Then
                                        If ns = prefixNs Then
                                            [as].Remove()
                                        End If
                                        [as] = Nothing
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Repeats the same test against declarations already collected from
                            ' earlier elements, so a second element declaring q for namespace C
                            ' drops its copy once the first one has been collected.
                            If [as] IsNot Nothing Then
                                If attributes IsNot Nothing Then
                                    Dim n As Integer = attributes.Count - 1
                                    For i As Integer = 0 To n
                                        Dim [at] As Global.System.Xml.Linq.XAttribute = attributes(i)
                                        Dim qnm = [at].Name.LocalName
                                        Dim attrNs = [at].Annotation(Of Global.System.Xml.Linq.XNamespace)()
                                        If attrNs IsNot Nothing Then
                                            If lnm.Equals(qnm) Then
                                                If ns = attrNs Then
                                                    [as].Remove()
                                                End If
                                                [as] = Nothing
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                ' A prefix not matched so far is detached from the element and
                                ' appended to attributes, so later calls sharing the list treat it
                                ' as already declared.
                                If [as] IsNot Nothing Then
                                    [as].Remove()
                                    attributes.Add([as])
                                End If
                            End If
                        End If
                    End If
                    [as] = [next]
                End While
            End If
            Return e
        End Function

        ''' <summary>
        ''' Captures the three arguments once so the removal can be passed as a delegate over many
        ''' items without restating them.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Private NotInheritable Class RemoveNamespaceAttributesClosure
            Private ReadOnly m_inScopePrefixes As String()
            Private ReadOnly m_inScopeNs As Global.System.Xml.Linq.XNamespace()
            Private ReadOnly m_attributes As Global.System.Collections.Generic.List(Of Global.System.Xml.Linq.XAttribute)

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Sub New(ByVal inScopePrefixes As String(), ByVal inScopeNs As Global.System.Xml.Linq.XNamespace(), ByVal attributes As Global.System.Collections.Generic.List(Of Global.System.Xml.Linq.XAttribute))
                m_inScopePrefixes = inScopePrefixes
                m_inScopeNs = inScopeNs
                m_attributes = attributes
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Function ProcessXElement(ByVal elem As Global.System.Xml.Linq.XElement) As Global.System.Xml.Linq.XElement
                Return InternalXmlHelper.RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, elem)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Function ProcessObject(ByVal obj As Object) As Object
                Dim elem = TryCast(obj, Global.System.Xml.Linq.XElement)
                If elem IsNot Nothing Then
                    Return InternalXmlHelper.RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, elem)
                Else
                    Return obj
                End If
            End Function
        End Class
    End Class
End Namespace

#End If
