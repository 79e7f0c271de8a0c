'''<summary>
'''Represents a WMI instance of a WMI class.
'''</summary>
Public Class BcdStore
    Inherits System.ComponentModel.Component
    
    Private PrivateSystemProperties As ManagementSystemProperties
    
    Private PrivateLateBoundObject As System.Management.ManagementObject
    
    Private AutoCommitProp As Boolean
    
    Private embeddedObj As System.Management.ManagementBaseObject
    
    Private curObj As System.Management.ManagementBaseObject
    
    Private isEmbedded As Boolean
    
    Private Shared CreatedWmiNamespace As String = "root\WMI"
    
    Private Shared CreatedClassName As String = "BcdStore"
    
    Private Shared statMgmtScope As System.Management.ManagementScope = Nothing
    
    Public Sub New()
        MyBase.New
        Me.InitializeObject(Nothing, Nothing, Nothing)
    End Sub
    
    Public Sub New(ByVal keyFilePath As String)
        MyBase.New
        ' ConstructPath builds the object path from the key. For example, keyFilePath "store1"
        ' gives root\WMI:BcdStore.FilePath="store1". InitializeObject then checks that the path
        ' names a BcdStore, and throws ArgumentException if it does not.
        Me.InitializeObject(Nothing, New System.Management.ManagementPath(BcdStore.ConstructPath(keyFilePath)), Nothing)
    End Sub
    
    Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal keyFilePath As String)
        MyBase.New
        ' Same as the single-string constructor, except that the given scope goes to both the
        ' class check and the bound ManagementObject.
        Me.InitializeObject(mgmtScope, New System.Management.ManagementPath(BcdStore.ConstructPath(keyFilePath)), Nothing)
    End Sub
    
    Public Sub New(ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        MyBase.New
        ' With no scope given, the ManagementObject is created with a null scope. The namespace
        ' then has to come from the path itself.
        Me.InitializeObject(Nothing, path, getOptions)
    End Sub
    
    Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath)
        MyBase.New
        Me.InitializeObject(mgmtScope, path, Nothing)
    End Sub
    
    Public Sub New(ByVal path As System.Management.ManagementPath)
        MyBase.New
        Me.InitializeObject(Nothing, path, Nothing)
    End Sub
    
    Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        MyBase.New
        Me.InitializeObject(mgmtScope, path, getOptions)
    End Sub
    
    ''' <summary>
    ''' Wraps an existing, bound ManagementObject. Initialize runs first so that isEmbedded is
    ''' False. While the class check runs, curObj is still Nothing, so ManagementClassName compares
    ''' against the literal BcdStore name.
    ''' </summary>
    Public Sub New(ByVal theObject As System.Management.ManagementObject)
        MyBase.New
        Me.Initialize
        ' The check accepts the object if its __CLASS is BcdStore or if BcdStore appears in its
        ' __DERIVATION list. The comparison ignores case.
        If (Me.CheckIfProperClass(CType(theObject, System.Management.ManagementBaseObject)) = True) Then
            Me.PrivateLateBoundObject = theObject
            Me.PrivateSystemProperties = New ManagementSystemProperties(Me.PrivateLateBoundObject)
            Me.curObj = Me.PrivateLateBoundObject
        Else
            Throw New System.ArgumentException("Class name does not match.")
        End If
    End Sub
    
    ''' <summary>
    ''' Wraps an embedded ManagementBaseObject, such as an out parameter returned by a WMI method.
    ''' After this, Scope and Path return Nothing and CommitObject does nothing. The instance method
    ''' wrappers return False and never call WMI.
    ''' </summary>
    Public Sub New(ByVal theObject As System.Management.ManagementBaseObject)
        MyBase.New
        Me.Initialize
        If (Me.CheckIfProperClass(theObject) = True) Then
            Me.embeddedObj = theObject
            Me.PrivateSystemProperties = New ManagementSystemProperties(theObject)
            Me.curObj = Me.embeddedObj
            ' Set after the class check passes, so a rejected object leaves no half-built embedded
            ' state behind the exception.
            Me.isEmbedded = true
        Else
            Throw New System.ArgumentException("Class name does not match.")
        End If
    End Sub
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property OriginatingNamespace As String
        Get
            ' Always returns the literal namespace, whatever scope or path the wrapped object
            ' really uses.
            Return "root\WMI"
        End Get
    End Property
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ManagementClassName As String
        Get
            ' Starts from the default class name. That default is what callers get during
            ' construction, before curObj is assigned.
            Dim strRet As String = CreatedClassName
            If (Not (Me.curObj) Is Nothing) Then
                If (Not (Me.curObj.ClassPath) Is Nothing) Then
                    ' Reads the live class name of the wrapped object. A subclass instance
                    ' therefore reports its own name here, not BcdStore.
                    strRet = CType(Me.curObj("__CLASS"),String)
                    If ((strRet Is Nothing)  _
                                OrElse (strRet Is String.Empty)) Then
                        ' A missing or empty __CLASS falls back to the default, so this property
                        ' never returns Nothing.
                        strRet = CreatedClassName
                    End If
                End If
            End If
            Return strRet
        End Get
    End Property
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property SystemProperties As ManagementSystemProperties
        Get
            ' Built in the constructor over the same object that curObj refers to.
            Return Me.PrivateSystemProperties
        End Get
    End Property
    
    <System.ComponentModel.Browsable(false),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property LateBoundObject As System.Management.ManagementBaseObject
        Get
            ' Returns the raw WMI object for callers that need properties this wrapper does not
            ' expose. It may be either the bound or the embedded object.
            Return Me.curObj
        End Get
    End Property
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Property Scope As System.Management.ManagementScope
        Get
            ' Embedded objects have no scope of their own, so the getter returns Nothing.
            If (Me.isEmbedded = false) Then
                Return Me.PrivateLateBoundObject.Scope
            Else
                Return Nothing
            End If
        End Get
        Set
            ' When the object is embedded, the setter drops the value without any error.
            If (Me.isEmbedded = false) Then
                Me.PrivateLateBoundObject.Scope = value
            End If
        End Set
    End Property
    
    <System.ComponentModel.Browsable(false),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Property AutoCommit As Boolean
        Get
            ' Initialize sets this to True. Only this property reads or writes it.
            Return Me.AutoCommitProp
        End Get
        Set
            Me.AutoCommitProp = value
        End Set
    End Property
    
    <System.ComponentModel.Browsable(true)>  _
    Public Property Path As System.Management.ManagementPath
        Get
            ' Embedded objects have no path, so the getter returns Nothing.
            If (Me.isEmbedded = false) Then
                Return Me.PrivateLateBoundObject.Path
            Else
                Return Nothing
            End If
        End Get
        Set
            If (Me.isEmbedded = false) Then
                ' The new path is validated before it is assigned. If its ClassName matches, no
                ' WMI call is made. Otherwise a ManagementObject is built at that path and its
                ' class and derivation are read, which queries WMI.
                If (Me.CheckIfProperClass(Nothing, value, Nothing) = true) Then
                    Me.PrivateLateBoundObject.Path = value
                Else
                    ' A rejected path leaves the current path unchanged.
                    Throw New System.ArgumentException("Class name does not match.")
                End If
            End If
        End Set
    End Property
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shared Property StaticScope As System.Management.ManagementScope
        Get
            ' A single value shared by every BcdStore in the process. GetInstances and
            ' CreateInstance use it when no scope is passed, and the static method wrappers always
            ' use it.
            Return BcdStore.statMgmtScope
        End Get
        Set
            ' Takes effect for later static calls only. Objects that are already bound keep their
            ' own scope.
            BcdStore.statMgmtScope = value
        End Set
    End Property
    
    <System.ComponentModel.Browsable(true),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden),  _
     System.ComponentModel.Description("A BcdStore is uniquely identified by its file path. The system store is denoted v"& _
        "ia an empty file path.")>  _
    Public ReadOnly Property FilePath As String
        Get
            ' Reads the key property from whichever object curObj refers to. For a bound but not
            ' yet fetched ManagementObject, this read may make the library fetch the instance from
            ' WMI.
            Return CType(Me.curObj("FilePath"),String)
        End Get
    End Property
    
    Private Function CheckIfProperClass(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal OptionsParam As System.Management.ObjectGetOptions) As Boolean
        ' Fast path: a path whose ClassName already matches, ignoring case under the invariant
        ' culture, is accepted without contacting WMI.
        If ((Not (path) Is Nothing)  _
                    AndAlso (String.Compare(path.ClassName, Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return true
        Else
            ' Slow path: binds a temporary ManagementObject to the path, so that the next check
            ' can read its real __CLASS and __DERIVATION from WMI.
            Return Me.CheckIfProperClass(CType(New System.Management.ManagementObject(mgmtScope, path, OptionsParam), System.Management.ManagementBaseObject))
        End If
    End Function
    
    Private Function CheckIfProperClass(ByVal theObj As System.Management.ManagementBaseObject) As Boolean
        ' Accepts an exact class match first, ignoring case. ManagementClassName supplies the
        ' expected name, which during construction is the literal BcdStore.
        If ((Not (theObj) Is Nothing)  _
                    AndAlso (String.Compare(CType(theObj("__CLASS"),String), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return true
        Else
            ' __DERIVATION lists the ancestor classes of the object, nearest first. Scanning it
            ' accepts instances of classes derived from BcdStore.
            Dim parentClasses As System.Array = CType(theObj("__DERIVATION"),System.Array)
            If (Not (parentClasses) Is Nothing) Then
                Dim count As Integer = 0
                count = 0
                ' Linear scan that stops at the first match. For example, __CLASS "X" with
                ' __DERIVATION {"BcdStore"} returns True on the first entry.
                Do While (count < parentClasses.Length)
                    If (String.Compare(CType(parentClasses.GetValue(count),String), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                        Return true
                    End If
                    count = (count + 1)
                Loop
            End If
        End If
        ' Reached when neither the class nor any ancestor matches, or when the derivation list is
        ' Nothing.
        Return false
    End Function
    
    <System.ComponentModel.Browsable(true)>  _
    Public Sub CommitObject()
        ' Put writes the current property values of the bound object back to WMI. For embedded
        ' objects this does nothing, because they cannot be saved on their own.
        If (Me.isEmbedded = false) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    <System.ComponentModel.Browsable(true)>  _
    Public Sub CommitObject(ByVal putOptions As System.Management.PutOptions)
        If (Me.isEmbedded = false) Then
            ' Same as the parameterless commit, but the caller's PutOptions control how the write
            ' is made.
            Me.PrivateLateBoundObject.Put(putOptions)
        End If
    End Sub
    
    Private Sub Initialize()
        ' Called first by every constructor path, so isEmbedded is False unless the embedded
        ' constructor sets it later.
        Me.AutoCommitProp = true
        Me.isEmbedded = false
    End Sub
    
    Private Shared Function ConstructPath(ByVal keyFilePath As String) As String
        Dim strPath As String = "root\WMI:BcdStore"
        ' Builds Namespace:Class.Key="value" by plain concatenation, with the key wrapped in
        ' double quotes as given. For example, "store1" gives root\WMI:BcdStore.FilePath="store1".
        strPath = System.String.Concat(strPath, System.String.Concat(".FilePath=", System.String.Concat("""", System.String.Concat(keyFilePath, """"))))
        Return strPath
    End Function
    
    Private Sub InitializeObject(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        Me.Initialize
        ' The check runs only for a non-null path. A null path falls through to the Else branch
        ' and binds an unbound object.
        If ((Not (path) Is Nothing)  _
                    AndAlso (Me.CheckIfProperClass(mgmtScope, path, getOptions) <> true)) Then
            Throw New System.ArgumentException("Class name does not match.")
        Else
            ' The ManagementObject is created only after the check has passed. The check itself
            ' may already have contacted WMI through a separate temporary object.
            Me.PrivateLateBoundObject = New System.Management.ManagementObject(mgmtScope, path, getOptions)
            Me.PrivateSystemProperties = New ManagementSystemProperties(Me.PrivateLateBoundObject)
            ' curObj and PrivateLateBoundObject point at the same object from here on, so property
            ' reads and method calls share one instance.
            Me.curObj = Me.PrivateLateBoundObject
        End If
    End Sub
    
    Public Shared Overloads Function GetInstances() As BcdStoreCollection
        ' Routes to the three-argument form with no scope, condition or property list, which
        ' selects every BcdStore instance.
        Return BcdStore.GetInstances(Nothing, Nothing, Nothing)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal condition As String) As BcdStoreCollection
        ' condition is the WHERE part of the query that the three-argument form builds.
        Return BcdStore.GetInstances(Nothing, condition, Nothing)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal selectedProperties() As String) As BcdStoreCollection
        ' selectedProperties limits which properties the query returns. Nothing means all of them.
        Return BcdStore.GetInstances(Nothing, Nothing, selectedProperties)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal condition As String, ByVal selectedProperties() As String) As BcdStoreCollection
        Return BcdStore.GetInstances(Nothing, condition, selectedProperties)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal enumOptions As System.Management.EnumerationOptions) As BcdStoreCollection
        ' Scope resolution order: the argument first, then StaticScope, then a new default scope
        ' pointed at root\WMI. The same order is repeated in the query-based overload.
        If (mgmtScope Is Nothing) Then
            If (BcdStore.statMgmtScope Is Nothing) Then
                mgmtScope = New System.Management.ManagementScope
                mgmtScope.Path.NamespacePath = "root\WMI"
            Else
                mgmtScope = BcdStore.statMgmtScope
            End If
        End If
        Dim pathObj As System.Management.ManagementPath = New System.Management.ManagementPath
        pathObj.ClassName = "BcdStore"
        pathObj.NamespacePath = "root\WMI"
        ' Enumerates through the class object rather than through a query, so this overload cannot
        ' filter by condition.
        Dim clsObject As System.Management.ManagementClass = New System.Management.ManagementClass(mgmtScope, pathObj, Nothing)
        If (enumOptions Is Nothing) Then
            enumOptions = New System.Management.EnumerationOptions
            ' EnsureLocatable makes the returned objects carry their paths. The BcdStore wrappers
            ' built from them can then use Path, CommitObject and the instance methods.
            enumOptions.EnsureLocatable = true
        End If
        ' The returned collection makes a new BcdStore wrapper each time an element is read.
        Return New BcdStoreCollection(clsObject.GetInstances(enumOptions))
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal condition As String) As BcdStoreCollection
        ' Passes the scope through. A null scope is resolved by the three-argument overload.
        Return BcdStore.GetInstances(mgmtScope, condition, Nothing)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal selectedProperties() As String) As BcdStoreCollection
        Return BcdStore.GetInstances(mgmtScope, Nothing, selectedProperties)
    End Function
    
    Public Shared Overloads Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal condition As String, ByVal selectedProperties() As String) As BcdStoreCollection
        If (mgmtScope Is Nothing) Then
            If (BcdStore.statMgmtScope Is Nothing) Then
                mgmtScope = New System.Management.ManagementScope
                mgmtScope.Path.NamespacePath = "root\WMI"
            Else
                mgmtScope = BcdStore.statMgmtScope
            End If
        End If
        ' SelectQuery builds a WQL select over BcdStore from the condition and the property list.
        ' Nothing for either one means no WHERE clause or all properties.
        Dim objectSearcher As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(mgmtScope, New System.Management.SelectQuery("BcdStore", condition, selectedProperties))
        Dim enumOptions As System.Management.EnumerationOptions = New System.Management.EnumerationOptions
        ' Set explicitly, because the searcher's default options are not locatable.
        enumOptions.EnsureLocatable = true
        objectSearcher.Options = enumOptions
        ' Enumeration runs when the collection is walked or counted, not when it is created here.
        Return New BcdStoreCollection(objectSearcher.Get)
    End Function
    
    <System.ComponentModel.Browsable(true)>  _
    Public Shared Function CreateInstance() As BcdStore
        Dim mgmtScope As System.Management.ManagementScope = Nothing
        ' Uses StaticScope if it is set. Otherwise it builds a fresh scope on CreatedWmiNamespace.
        If (BcdStore.statMgmtScope Is Nothing) Then
            mgmtScope = New System.Management.ManagementScope
            mgmtScope.Path.NamespacePath = CreatedWmiNamespace
        Else
            mgmtScope = BcdStore.statMgmtScope
        End If
        Dim pathObj As System.Management.ManagementPath = New System.Management.ManagementPath(CreatedClassName)
        Dim clsObject As System.Management.ManagementClass = New System.Management.ManagementClass(mgmtScope, pathObj, Nothing)
        ' ManagementClass.CreateInstance returns an unsaved ManagementObject, so the wrapper is
        ' built through the bound constructor. Nothing reaches WMI until CommitObject calls Put.
        Return New BcdStore(clsObject.CreateInstance)
    End Function
    
    <System.ComponentModel.Browsable(true)>  _
    Public Sub Delete()
        ' Removes the bound WMI instance by calling ManagementObject.Delete on it.
        Me.PrivateLateBoundObject.Delete
    End Sub
    
    'Function CopyObject([in] uint32 Flags,[in] string SourceId,[in] string SourceStoreFile,[out] object Object)
    Public Function CopyObject(ByVal Flags As UInt32, ByVal SourceId As String, ByVal SourceStoreFile As String, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        ' Every instance method wrapper follows this pattern: get the in-parameter object from
        ' WMI, fill it by name, invoke the method on the bound instance, then read the out
        ' parameters. Embedded wrappers skip all of it, return False and clear any out value.
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("CopyObject")
            inParams("Flags") = Flags
            inParams("SourceId") = SourceId
            inParams("SourceStoreFile") = SourceStoreFile
            outParams = Me.PrivateLateBoundObject.InvokeMethod("CopyObject", inParams, Nothing)
            ' The Object out parameter comes back as an embedded object. Wrapping it with the
            ' ManagementBaseObject constructor of a wrapper class gives an embedded wrapper.
            [Object] = CType(outParams.Properties("Object").Value,System.Management.ManagementBaseObject)
            ' Convert.ToBoolean maps the WMI return value. True or any nonzero number becomes
            ' True.
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            [Object] = Nothing
            ' Convert.ToBoolean(0) is False, so an embedded wrapper reports failure without
            ' contacting WMI.
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function CopyObjects([in] uint32 Flags,[in] string SourceStoreFile,[in] uint32 Type)
    Public Function CopyObjects(ByVal Flags As UInt32, ByVal SourceStoreFile As String, ByVal Type As UInt32) As Boolean
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            ' CopyObjects has no out parameters, so only ReturnValue is read back.
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("CopyObjects")
            inParams("Flags") = Flags
            inParams("SourceStoreFile") = SourceStoreFile
            inParams("Type") = Type
            outParams = Me.PrivateLateBoundObject.InvokeMethod("CopyObjects", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function CreateObject([in] string Id,[in] uint32 Type,[out] object Object)
    Public Function CreateObject(ByVal Id As String, ByVal Type As UInt32, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            ' Id and Type are passed through unchanged. What counts as valid is decided by the WMI
            ' provider.
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("CreateObject")
            inParams("Id") = Id
            inParams("Type") = Type
            outParams = Me.PrivateLateBoundObject.InvokeMethod("CreateObject", inParams, Nothing)
            ' Cast the same way as in CopyObject. A failed call leaves whatever the provider
            ' returned, possibly Nothing.
            [Object] = CType(outParams.Properties("Object").Value,System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            [Object] = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function CreateStore([in] string File,[out] object Store)
    Public Shared Function CreateStore(ByVal File As String, ByRef Store As System.Management.ManagementBaseObject) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        ' The static wrappers bind to the class rather than an instance. Their path is the bare
        ' class name and their scope is StaticScope exactly as it stands, with no default built
        ' when it is Nothing.
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        inParams = mgmtClass.GetMethodParameters("CreateStore")
        inParams("File") = File
        ' Invoked on the class object, so no existing store instance is needed.
        outParams = mgmtClass.InvokeMethod("CreateStore", inParams, Nothing)
        ' Store is an embedded object. Wrapping it with New BcdStore through the
        ' ManagementBaseObject constructor gives an embedded wrapper, whose instance methods
        ' return False.
        Store = CType(outParams.Properties("Store").Value,System.Management.ManagementBaseObject)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function DeleteObject([in] string Id)
    Public Function DeleteObject(ByVal Id As String) As Boolean
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            ' Same instance-call pattern as CopyObject, with a single Id input.
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("DeleteObject")
            inParams("Id") = Id
            outParams = Me.PrivateLateBoundObject.InvokeMethod("DeleteObject", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function DeleteSystemStore()
    Public Shared Function DeleteSystemStore() As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        ' Stays Nothing because DeleteSystemStore takes no inputs, and InvokeMethod accepts a null
        ' in-parameter object.
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        outParams = mgmtClass.InvokeMethod("DeleteSystemStore", inParams, Nothing)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function EnumerateObjects([in] uint32 Type,[out] object Objects[])
    Public Function EnumerateObjects(ByVal Type As UInt32, ByRef Objects() As System.Management.ManagementBaseObject) As Boolean
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("EnumerateObjects")
            inParams("Type") = Type
            ' The provider fills the Objects out parameter with an array of embedded objects.
            outParams = Me.PrivateLateBoundObject.InvokeMethod("EnumerateObjects", inParams, Nothing)
            ' Cast straight to a ManagementBaseObject array. Each element is an embedded object,
            ' not a bound ManagementObject.
            Objects = (CType(outParams.Properties("Objects").Value,System.Management.ManagementBaseObject()))
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Objects = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function ExportStore([in] string File)
    Public Shared Function ExportStore(ByVal File As String) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        ' Same class-level pattern as CreateStore, with one File input and no out parameter.
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        inParams = mgmtClass.GetMethodParameters("ExportStore")
        inParams("File") = File
        outParams = mgmtClass.InvokeMethod("ExportStore", inParams, Nothing)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function GetSystemDisk([out] string Disk)
    Public Shared Function GetSystemDisk(ByRef Disk As String) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' GetSystemDisk has only an out parameter, so inParams is passed as Nothing.
        outParams = mgmtClass.InvokeMethod("GetSystemDisk", inParams, Nothing)
        ' Convert.ToString turns the Disk out value into a String. The result is assigned whether
        ' or not the call reported success.
        Disk = System.Convert.ToString(outParams.Properties("Disk").Value)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function GetSystemPartition([out] string Partition)
    Public Shared Function GetSystemPartition(ByRef Partition As String) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' Same shape as GetSystemDisk, reading the Partition out parameter instead.
        outParams = mgmtClass.InvokeMethod("GetSystemPartition", inParams, Nothing)
        Partition = System.Convert.ToString(outParams.Properties("Partition").Value)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function ImportStore([in] string File)
    Public Shared Function ImportStore(ByVal File As String) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' Same shape as ExportStore. The File value is handed to the provider as given.
        inParams = mgmtClass.GetMethodParameters("ImportStore")
        inParams("File") = File
        outParams = mgmtClass.InvokeMethod("ImportStore", inParams, Nothing)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function ImportStoreWithFlags([in] string File,[in] uint32 Flags)
    Public Shared Function ImportStoreWithFlags(ByVal File As String, ByVal Flags As UInt32) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' Like ImportStore, but with an extra Flags value that is passed through uninterpreted.
        inParams = mgmtClass.GetMethodParameters("ImportStoreWithFlags")
        inParams("File") = File
        inParams("Flags") = Flags
        outParams = mgmtClass.InvokeMethod("ImportStoreWithFlags", inParams, Nothing)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function OpenObject([in] string Id,[out] object Object)
    Public Function OpenObject(ByVal Id As String, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        If (Me.isEmbedded = false) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            ' Same instance-call pattern as CreateObject, with only an Id input.
            inParams = Me.PrivateLateBoundObject.GetMethodParameters("OpenObject")
            inParams("Id") = Id
            outParams = Me.PrivateLateBoundObject.InvokeMethod("OpenObject", inParams, Nothing)
            ' Returns the opened object as an embedded object. It is Nothing only when the
            ' provider supplies none.
            [Object] = CType(outParams.Properties("Object").Value,System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            [Object] = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function
    
    'Function OpenStore([in] string File,[out] object Store)
    Public Shared Function OpenStore(ByVal File As String, ByRef Store As System.Management.ManagementBaseObject) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' Runs on the class, like CreateStore. The returned Store is the handle the instance
        ' methods are later called on.
        inParams = mgmtClass.GetMethodParameters("OpenStore")
        inParams("File") = File
        outParams = mgmtClass.InvokeMethod("OpenStore", inParams, Nothing)
        ' To call instance methods on the returned store, it needs a bound wrapper. An embedded
        ' wrapper built from this value returns False from every instance method.
        Store = CType(outParams.Properties("Store").Value,System.Management.ManagementBaseObject)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    'Function SetSystemStoreDevice([in] string Partition)
    Public Shared Function SetSystemStoreDevice(ByVal Partition As String) As Boolean
        Dim mgmtClass As System.Management.ManagementClass
        Dim inParams As System.Management.ManagementBaseObject = Nothing
        Dim outParams As System.Management.ManagementBaseObject
        Dim classPath As System.Management.ManagementPath
        classPath = New System.Management.ManagementPath(CreatedClassName)
        mgmtClass = New System.Management.ManagementClass(BcdStore.statMgmtScope, classPath, Nothing)
        ' Class-level call with a single Partition input. Only ReturnValue is read back.
        inParams = mgmtClass.GetMethodParameters("SetSystemStoreDevice")
        inParams("Partition") = Partition
        outParams = mgmtClass.InvokeMethod("SetSystemStoreDevice", inParams, Nothing)
        Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
    End Function
    
    ''' <summary>
    ''' Adapts a ManagementObjectCollection to ICollection and creates BcdStore wrappers lazily.
    ''' Objects are wrapped only when they are copied out or enumerated, and each read makes a new
    ''' wrapper.
    ''' </summary>
    Public Class BcdStoreCollection
        Implements System.Collections.ICollection
        
        ''' <summary>
        ''' The raw result of GetInstances or of the searcher. Every member forwards to it.
        ''' </summary>
        Private privColObj As System.Management.ManagementObjectCollection
        
        Public Sub New(ByVal objCollection As System.Management.ManagementObjectCollection)
            MyBase.New
            Me.privColObj = objCollection
        End Sub
        
        Public Overridable ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
            Get
                ' Forwarded to the underlying WMI collection.
                Return Me.privColObj.Count
            End Get
        End Property
        
        Public Overridable ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return Me.privColObj.IsSynchronized
            End Get
        End Property
        
        Public Overridable ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
            Get
                ' Returns the wrapper itself, not the inner collection's SyncRoot.
                Return Me
            End Get
        End Property
        
        Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            ' Copies the raw WMI objects first, then replaces them in the array with wrappers.
            Me.privColObj.CopyTo(array, index)
            Dim nCtr As Integer
            nCtr = 0
            ' The rewrap loop runs over the whole array from index 0, not only over the range
            ' starting at index. Each slot is cast to ManagementObject and passed through the
            ' class check.
            Do While (nCtr < array.Length)
                array.SetValue(New BcdStore(CType(array.GetValue(nCtr),System.Management.ManagementObject)), nCtr)
                nCtr = (nCtr + 1)
            Loop
        End Sub
        
        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Wraps the WMI enumerator, so walking the collection with For Each yields BcdStore
            ' objects.
            Return New BcdStoreEnumerator(Me.privColObj.GetEnumerator)
        End Function
        
        ''' <summary>
        ''' Thin IEnumerator adapter. Position and reset behaviour come entirely from the inner
        ''' ManagementObjectEnumerator.
        ''' </summary>
        Public Class BcdStoreEnumerator
            Implements System.Collections.IEnumerator
            
            Private privObjEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator
            
            Public Sub New(ByVal objEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator)
                MyBase.New
                Me.privObjEnum = objEnum
            End Sub
            
            Public Overridable ReadOnly Property Current As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Builds a new BcdStore on each read. Two reads of Current give separate
                    ' wrappers over the same ManagementObject, and each one repeats the class
                    ' check.
                    Return New BcdStore(CType(Me.privObjEnum.Current,System.Management.ManagementObject))
                End Get
            End Property
            
            Public Overridable Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Advances the underlying WMI enumerator. It returns False once the results are
                ' used up.
                Return Me.privObjEnum.MoveNext
            End Function
            
            Public Overridable Sub Reset() Implements System.Collections.IEnumerator.Reset
                ' Forwarded unchanged, so whether a reset is allowed depends on how the underlying
                ' collection was enumerated.
                Me.privObjEnum.Reset
            End Sub
        End Class
    End Class
    
    ''' <summary>
    ''' Type converter for WMI-backed properties. It forwards everything to the standard converter
    ''' for the wrapped .NET type, except that ConvertTo returns placeholder text for values the
    ''' context marks as not to be serialized.
    ''' </summary>
    Public Class WMIValueTypeConverter
        Inherits System.ComponentModel.TypeConverter
        
        Private baseConverter As System.ComponentModel.TypeConverter
        
        Private baseType As System.Type
        
        Public Sub New(ByVal inBaseType As System.Type)
            MyBase.New
            ' Looked up once per converter. Every forwarding member below relies on it.
            Me.baseConverter = System.ComponentModel.TypeDescriptor.GetConverter(inBaseType)
            Me.baseType = inBaseType
        End Sub
        
        Public Overrides Overloads Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal srcType As System.Type) As Boolean
            ' Pure delegation, like each of the other overrides here except ConvertTo.
            Return baseConverter.CanConvertFrom(context, srcType)
        End Function
        
        Public Overrides Overloads Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return baseConverter.CanConvertTo(context, destinationType)
        End Function
        
        Public Overrides Overloads Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Return baseConverter.ConvertFrom(context, culture, value)
        End Function
        
        Public Overrides Overloads Function CreateInstance(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal dictionary As System.Collections.IDictionary) As Object
            Return baseConverter.CreateInstance(context, dictionary)
        End Function
        
        Public Overrides Overloads Function GetCreateInstanceSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetCreateInstanceSupported(context)
        End Function
        
        Public Overrides Overloads Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributeVar() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
            Return baseConverter.GetProperties(context, value, attributeVar)
        End Function
        
        Public Overrides Overloads Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetPropertiesSupported(context)
        End Function
        
        Public Overrides Overloads Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return baseConverter.GetStandardValues(context)
        End Function
        
        Public Overrides Overloads Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetStandardValuesExclusive(context)
        End Function
        
        Public Overrides Overloads Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetStandardValuesSupported(context)
        End Function
        
        Public Overrides Overloads Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' The enum case is detected by the base type of the wrapped type being System.Enum.
            If Object.ReferenceEquals(baseType.BaseType, GetType(System.[Enum])) Then
                ' A value that already has the requested type is returned unchanged, without going
                ' through the enum converter.
                If (value IsNot Nothing) AndAlso Object.ReferenceEquals(value.GetType, destinationType) Then
                    Return value
                End If
                ' A null enum value whose property should not be serialized becomes the marker
                ' text NULL_ENUM_VALUE.
                If ((value Is Nothing)  _
                            AndAlso ((Not (context) Is Nothing)  _
                            AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false))) Then
                    Return "NULL_ENUM_VALUE"
                End If
                Return baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' The Boolean case. The check on the base type being ValueType always holds for
            ' Boolean, so this branch depends only on the first test.
            If (Object.ReferenceEquals(baseType, GetType(Boolean)) AndAlso Object.ReferenceEquals(baseType.BaseType, GetType(System.ValueType))) Then
                ' A null Boolean that should not be serialized shows as an empty string, not as
                ' False.
                If ((value Is Nothing)  _
                            AndAlso ((Not (context) Is Nothing)  _
                            AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false))) Then
                    Return ""
                End If
                Return baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' For all other types, any value the context marks as not to be serialized shows as an
            ' empty string, whether or not it is null.
            If ((Not (context) Is Nothing)  _
                        AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false)) Then
                Return ""
            End If
            ' Reached when there is no context or when the value should be serialized.
            Return baseConverter.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
    
    ''' <summary>
    ''' Read-only view of the double-underscore WMI system properties of one object. Each getter
    ''' reads the live value by name. The ExpandableObjectConverter attribute lets a property grid
    ''' expand it.
    ''' </summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))>  _
    Public Class ManagementSystemProperties
        
        ''' <summary>
        ''' The same object the owning BcdStore holds in curObj, whether it is bound or embedded.
        ''' </summary>
        Private PrivateLateBoundObject As System.Management.ManagementBaseObject
        
        Public Sub New(ByVal ManagedObject As System.Management.ManagementBaseObject)
            MyBase.New
            Me.PrivateLateBoundObject = ManagedObject
        End Sub
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property GENUS As Integer
            Get
                ' CType converts the raw __GENUS value to Integer on each read. Nothing is cached.
                Return CType(Me.PrivateLateBoundObject("__GENUS"),Integer)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property [CLASS] As String
            Get
                ' Matches what ManagementClassName reads, but without the fallback to the default
                ' class name.
                Return CType(Me.PrivateLateBoundObject("__CLASS"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property SUPERCLASS As String
            Get
                ' The immediate parent class name. It is Nothing for a class with no parent.
                Return CType(Me.PrivateLateBoundObject("__SUPERCLASS"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property DYNASTY As String
            Get
                ' The top-most ancestor class name.
                Return CType(Me.PrivateLateBoundObject("__DYNASTY"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property RELPATH As String
            Get
                ' The relative path, which holds only the class and key. It has no server or
                ' namespace part.
                Return CType(Me.PrivateLateBoundObject("__RELPATH"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property PROPERTY_COUNT As Integer
            Get
                ' The number of non-system properties on the object.
                Return CType(Me.PrivateLateBoundObject("__PROPERTY_COUNT"),Integer)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property DERIVATION As String()
            Get
                ' The same ancestor list that CheckIfProperClass scans, cast here to a String
                ' array.
                Return CType(Me.PrivateLateBoundObject("__DERIVATION"),String())
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property SERVER As String
            Get
                ' The machine the object came from.
                Return CType(Me.PrivateLateBoundObject("__SERVER"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property [NAMESPACE] As String
            Get
                ' The WMI namespace of the object.
                Return CType(Me.PrivateLateBoundObject("__NAMESPACE"),String)
            End Get
        End Property
        
        <System.ComponentModel.Browsable(true)>  _
        Public ReadOnly Property PATH As String
            Get
                ' The full path, combining server, namespace and relative path.
                Return CType(Me.PrivateLateBoundObject("__PATH"),String)
            End Get
        End Property
    End Class
End Class
