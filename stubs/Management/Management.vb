' Stand-in for System.Management (WMI), which Mono does not implement: only the types and members
' that BcdStore.vb calls. Objects live in the in-memory repository of BcdProvider.vb, which holds
' the class BcdStore of the namespace root\WMI and does the BCD provider's work.
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementPath
        Public Property ClassName As String = ""
        Public Property NamespacePath As String = ""
        Friend KeyName As String
        Friend KeyValue As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Parses [\\server\]namespace:Class[.Key="value"], or a bare class name.
        ''' </summary>
        Public Sub New(ByVal path As String)
            ' A leading \\server\ is matched but dropped, whereas the real ManagementPath keeps it
            ' in its Server property.
            Dim m As Match = Regex.Match(path, "^(?:\\\\[^\\]+\\)?(?:([^:]*):)?([^.=]*)(?:\.(\w+)=(?:""(.*)""|'(.*)'))?$")
            If Not m.Success Then Throw New ArgumentException("Invalid object path: " & path)
            NamespacePath = m.Groups(1).Value
            ClassName = m.Groups(2).Value
            If m.Groups(3).Success Then
                KeyName = m.Groups(3).Value
                KeyValue = m.Groups(4).Value & m.Groups(5).Value
            End If
        End Sub
    End Class

    Public Class ManagementScope
        Public Property Path As New ManagementPath With {.NamespacePath = "root\cimv2"}
    End Class

    Public Class ObjectGetOptions
    End Class

    Public Class PutOptions
    End Class

    Public Class EnumerationOptions
        Public Property EnsureLocatable As Boolean
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly owner As ManagementBaseObject

        Friend Sub New(ByVal owner As ManagementBaseObject)
            Me.owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                ' A property the object lacks yields a PropertyData whose Value is Nothing, where
                ' the real collection throws a ManagementException for a name the class does not
                ' define.
                Return New PropertyData With {.Value = owner(propertyName)}
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An object's properties by name; the system properties (named with two leading underscores)
    ''' are worked out from its class, keys and namespace.
    ''' </summary>
    Public Class ManagementBaseObject
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ClassName As String

        Friend Sub New(ByVal className As String)
            Me.ClassName = className
        End Sub

        Friend Overridable Sub Bind()
        End Sub

        Friend Overridable ReadOnly Property Genus As Integer
            Get
                Return 2
            End Get
        End Property

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Bind()
                If propertyName.StartsWith("__") Then Return SystemProperty(propertyName)
                Dim value As Object = Nothing
                ' Any name the object does not hold reads as Nothing here; WMI throws a
                ' ManagementException for a property name the class does not define.
                Values.TryGetValue(propertyName, value)
                Return value
            End Get
            Set(ByVal value As Object)
                Values(propertyName) = value
            End Set
        End Property

        Public ReadOnly Property ClassPath As ManagementPath
            Get
                Bind()
                Return New ManagementPath With {.NamespacePath = BcdProvider.NamespaceName, .ClassName = If(ClassName, "")}
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return New PropertyDataCollection(Me)
            End Get
        End Property

        Private Function SystemProperty(ByVal name As String) As Object
            Select Case name.ToUpperInvariant
                Case "__CLASS", "__DYNASTY"
                    Return ClassName
                Case "__SUPERCLASS"
                    Return Nothing
                Case "__DERIVATION"
                    Return New String() {}
                Case "__GENUS"
                    Return Genus
                Case "__PROPERTY_COUNT"
                    Return Values.Count
                Case "__NAMESPACE"
                    Return BcdProvider.NamespaceName
                Case "__SERVER"
                    Return Environment.MachineName
                Case "__RELPATH"
                    Return BcdProvider.RelativePath(Me)
                Case "__PATH"
                    Dim relPath As String = BcdProvider.RelativePath(Me)
                    Return If(relPath Is Nothing, Nothing, "\\" & Environment.MachineName & "\" & BcdProvider.NamespaceName & ":" & relPath)
            End Select
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' An instance, bound by its path when it is first used: a path to a store that the
    ''' repository does not know fails then, as WMI does.
    ''' </summary>
    Public Class ManagementObject
        Inherits ManagementBaseObject
        Private scopeValue As ManagementScope
        Private pathValue As ManagementPath
        Private bound As Boolean

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            MyBase.New(If(path Is Nothing, Nothing, path.ClassName))
            scopeValue = scope
            pathValue = path
        End Sub

        Public Property Scope As ManagementScope
            Get
                If scopeValue Is Nothing Then scopeValue = New ManagementScope With {.Path = New ManagementPath With {.NamespacePath = NamespaceOf()}}
                Return scopeValue
            End Get
            Set(ByVal value As ManagementScope)
                scopeValue = value
            End Set
        End Property

        Public Property Path As ManagementPath
            Get
                Return pathValue
            End Get
            Set(ByVal value As ManagementPath)
                pathValue = value
                ClassName = value.ClassName
                Values.Clear()
                bound = False
            End Set
        End Property

        ''' <summary>
        ''' The path's namespace, else the scope's, else WMI's default root\cimv2.
        ''' </summary>
        Friend Function NamespaceOf() As String
            If pathValue IsNot Nothing AndAlso pathValue.NamespacePath <> "" Then Return pathValue.NamespacePath
            If scopeValue IsNot Nothing Then Return scopeValue.Path.NamespacePath
            Return "root\cimv2"
        End Function

        Friend Overrides Sub Bind()
            If bound OrElse pathValue Is Nothing OrElse pathValue.KeyName Is Nothing Then Return
            BcdProvider.CheckClass(NamespaceOf, ClassName)
            ' A store the repository does not know throws InvalidOperationException, where WMI
            ' throws a ManagementException with the code NotFound.
            If Not BcdProvider.Known.Contains(pathValue.KeyValue) Then Throw New InvalidOperationException("Not found")
            BindTo(pathValue.KeyValue, True)
        End Sub

        ''' <summary>
        ''' Binds this object to a known store; it holds FilePath unless holdsFilePath is False.
        ''' </summary>
        Friend Sub BindTo(ByVal filePath As String, ByVal holdsFilePath As Boolean)
            pathValue = New ManagementPath(BcdProvider.NamespaceName & ":" & BcdProvider.StoreClass & ".FilePath=""" & filePath & """")
            ClassName = BcdProvider.StoreClass
            If holdsFilePath Then Values("FilePath") = filePath
            bound = True
        End Sub

        Public Function Put() As ManagementPath
            Bind()
            Dim filePath As String = If(CStr(Me("FilePath")), "")
            BcdProvider.MakeKnown(filePath)
            BindTo(filePath, True)
            Return pathValue
        End Function

        Public Function Put(ByVal options As PutOptions) As ManagementPath
            Return Put()
        End Function

        Public Sub Delete()
            Bind()
            BcdProvider.Known.Remove(CStr(Me("FilePath")))
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            ' The method name is not checked and the parameters object starts empty, unlike WMI,
            ' which throws for an unknown method and returns an object already holding that
            ' method's input parameters.
            Return New ManagementBaseObject("__PARAMETERS")
        End Function

        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object) As ManagementBaseObject
            Bind()
            BcdProvider.CheckClass(NamespaceOf, ClassName)
            If TypeOf Me Is ManagementClass Then Return BcdProvider.InvokeStatic(methodName, inParameters)
            Return BcdProvider.InvokeInstance(CStr(Me("FilePath")), methodName, inParameters)
        End Function
    End Class

    Public Class ManagementClass
        Inherits ManagementObject

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            MyBase.New(scope, path, options)
        End Sub

        Friend Overrides ReadOnly Property Genus As Integer
            Get
                Return 1
            End Get
        End Property

        Public Function GetInstances(ByVal options As EnumerationOptions) As ManagementObjectCollection
            BcdProvider.CheckClass(NamespaceOf, ClassName)
            Return New ManagementObjectCollection(BcdProvider.Instances(Scope, Nothing, Nothing, options))
        End Function

        Public Function CreateInstance() As ManagementObject
            BcdProvider.CheckClass(NamespaceOf, ClassName)
            Return New ManagementObject(Scope, New ManagementPath(NamespaceOf() & ":" & ClassName), Nothing)
        End Function
    End Class

    Public Class SelectQuery
        Friend ReadOnly ClassName As String
        Friend ReadOnly Condition As String
        Friend ReadOnly SelectedProperties() As String

        Public Sub New(ByVal className As String, ByVal condition As String, ByVal selectedProperties() As String)
            Me.ClassName = className
            Me.Condition = condition
            Me.SelectedProperties = selectedProperties
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly scope As ManagementScope
        Private ReadOnly query As SelectQuery
        Public Property Options As New EnumerationOptions

        Public Sub New(ByVal scope As ManagementScope, ByVal query As SelectQuery)
            Me.scope = scope
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            BcdProvider.CheckClass(scope.Path.NamespacePath, query.ClassName)
            Return New ManagementObjectCollection(BcdProvider.Instances(scope, query.Condition, query.SelectedProperties, Options))
        End Function
    End Class

    Public Class ManagementObjectCollection
        Private ReadOnly items As List(Of ManagementObject)

        Friend Sub New(ByVal items As List(Of ManagementObject))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(items, ICollection).CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(items)
        End Function

        Public Class ManagementObjectEnumerator
            Private ReadOnly items As List(Of ManagementObject)
            Private position As Integer = -1

            Friend Sub New(ByVal items As List(Of ManagementObject))
                Me.items = items
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return items(position)
                End Get
            End Property

            Public Function MoveNext() As Boolean
                position += 1
                Return position < items.Count
            End Function

            Public Sub Reset()
                position = -1
            End Sub
        End Class
    End Class

End Namespace
