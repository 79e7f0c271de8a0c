Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports Reboot_To.ROOT.WMI

''' <summary>
''' BcdStore on the WMI stand-in, with StaticScope on root\WMI as the static methods need it.
''' </summary>
Public Class BcdStoreTests
    Implements IDisposable

    ''' <summary>
    ''' Exercises BcdStore's static store calls, its instance calls on boot objects, its binding
    ''' checks, instance listing and its value type converter. Each test starts from a fresh
    ''' temporary folder and an emptied system store. The constructor must set StaticScope before
    ''' any static call, because the static methods read StaticScope alone and throw when it is
    ''' Nothing. Dispose clears StaticScope and removes the folder. Store files are plain files in
    ''' that folder, so a test can read one to see what a call wrote. Loader is the type given to
    ''' object A, so filtering EnumerateObjects by it returns A but not B, which has type 1.
    ''' </summary>
    Private Const Loader As UInt32 = &H10200003UI
    ''' <summary>
    ''' Fixed object ids, so the same object can be created in a file store and then found by id in
    ''' the system store; the two differ only in their last digit.
    ''' </summary>
    Private Const A As String = "{0c1d2e3f-0000-4000-8000-00000000000a}"
    Private Const B As String = "{0c1d2e3f-0000-4000-8000-00000000000b}"
    ''' <summary>
    ''' A new folder for each test, because xUnit builds a new instance of the class for every test;
    ''' store file names therefore only need to be unique within one test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
    Private ReadOnly wmi As New ManagementScope

    Public Sub New()
        Directory.CreateDirectory(folder)
        wmi.Path.NamespacePath = "root\WMI"
        BcdStore.StaticScope = wmi
        ' The system store is not kept in the folder and outlives a test, so objects or exports
        ' left by an earlier test are removed here; this works only because StaticScope was set on
        ' the line before.
        BcdStore.DeleteSystemStore()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BcdStore.StaticScope = Nothing
        Directory.Delete(folder, True)
    End Sub

    Private Function NewStore(ByVal name As String) As String
        Dim file As String = Path.Combine(folder, name)
        ' CreateStore returns False for a path that already exists, so each name may be used once
        ' per test.
        Assert.True(BcdStore.CreateStore(file, Nothing))
        Return file
    End Function

    Private Shared Function FilePaths(ByVal stores As BcdStore.BcdStoreCollection) As String()
        Return stores.Cast(Of BcdStore).Select(Function(s) s.FilePath).ToArray
    End Function

    <Fact>
    Public Sub StoresAreCreatedOpenedExportedImportedAndDeleted()
        Dim file As String = Path.Combine(folder, "BCD")
        Dim store As ManagementBaseObject = Nothing
        ' Opening before creation returns False and leaves the out argument Nothing.
        Assert.False(BcdStore.OpenStore(file, store))
        Assert.Null(store)
        Assert.True(BcdStore.CreateStore(file, store))
        Assert.Equal(file, New BcdStore(store).FilePath)
        ' A second CreateStore on the same path fails.
        Assert.False(BcdStore.CreateStore(file, store))
        Assert.True(BcdStore.OpenStore(file, store))
        ' The empty path names the system store, which opens even though the constructor deleted
        ' it.
        Assert.True(BcdStore.OpenStore("", store))

        Dim system As New BcdStore("")
        Assert.True(system.CreateObject(A, Loader, Nothing))
        Dim export As String = Path.Combine(folder, "export")
        Assert.True(BcdStore.ExportStore(export))
        ' Deleting the system store removes A, which makes the import below the only way A can
        ' come back.
        Assert.True(BcdStore.DeleteSystemStore())
        Assert.False(system.OpenObject(A, Nothing))
        Assert.True(BcdStore.ImportStore(export))
        Assert.True(system.OpenObject(A, Nothing))
        ' Emptied again, so the flags overload has to bring A back by itself rather than pass on
        ' the first import's result.
        BcdStore.DeleteSystemStore()
        Assert.True(BcdStore.ImportStoreWithFlags(export, 0))
        Assert.True(system.OpenObject(A, Nothing))
        Assert.False(BcdStore.ImportStore(Path.Combine(folder, "missing")))
    End Sub

    <Fact>
    Public Sub SystemStoreDeviceIsRecorded()
        Dim partition As String = Nothing
        Dim disk As String = Nothing
        Assert.False(BcdStore.GetSystemPartition(partition))
        Assert.False(BcdStore.GetSystemDisk(disk))
        Assert.True(BcdStore.SetSystemStoreDevice("\Device\Harddisk0\Partition1"))
        Assert.True(BcdStore.GetSystemPartition(partition))
        Assert.True(BcdStore.GetSystemDisk(disk))
        ' The disk is the partition path with its last component cut off:
        ' "\Device\Harddisk0\Partition1" gives "\Device\Harddisk0".
        Assert.Equal({"\Device\Harddisk0\Partition1", "\Device\Harddisk0"}, {partition, disk})
    End Sub

    <Fact>
    Public Sub BootObjectsAreCreatedOpenedCopiedEnumeratedAndDeleted()
        Dim file As String = NewStore("BCD")
        Dim bcd As New BcdStore(file)
        Dim obj As ManagementBaseObject = Nothing
        Assert.True(bcd.CreateObject(A, Loader, obj))
        ' The new object reports its id, its store's file path and its type.
        Assert.Equal(New Object() {A, file, Loader}, {obj("Id"), obj("StoreFilePath"), obj("Type")})
        ' A duplicate id fails even with a different type, and the out object is reset to Nothing.
        Assert.False(bcd.CreateObject(A, 1, obj))
        Assert.Null(obj)
        Assert.True(bcd.CreateObject(B, 1, Nothing))
        ' Each object is written to the file as its id, a space and its type in decimal, so Loader
        ' appears as 270532611.
        Assert.Contains(A & " " & Loader, IO.File.ReadAllText(file))
        Assert.True(bcd.OpenObject(B, obj))
        Assert.Equal(1UI, obj("Type"))
        Dim objects() As ManagementBaseObject = Nothing
        Assert.True(bcd.EnumerateObjects(Loader, objects))
        Assert.Equal({A}, objects.Select(Function(o) o("Id")))

        Dim system As New BcdStore("")
        ' Flag 0 copies A from the file store under its own id; repeating it fails because the id
        ' now exists, while flag 1 succeeds and gives the copy a new id.
        Assert.True(system.CopyObject(0, A, file, obj))
        Assert.Equal(A, obj("Id"))
        Assert.False(system.CopyObject(0, A, file, obj))
        Assert.True(system.CopyObject(1, A, file, obj))
        Assert.NotEqual(A, obj("Id"))
        ' Copying from the file store brings B into the system store; a source path that does not
        ' exist makes the call return False.
        Assert.True(system.CopyObjects(0, file, 1))
        Assert.True(system.OpenObject(B, Nothing))
        Assert.False(system.CopyObjects(0, Path.Combine(folder, "missing"), 1))

        Assert.True(bcd.DeleteObject(A))
        ' Deleting an id that is already gone returns False, and the id no longer appears anywhere
        ' in the file.
        Assert.False(bcd.DeleteObject(A))
        Assert.DoesNotContain(A, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub BindingChecksTheClassAndTheStore()
        Dim file As String = NewStore("BCD")
        ' The class name in the path is accepted in lower case; SystemProperties gives it back as
        ' BcdStore and builds PATH with the machine name.
        Dim byPath As New BcdStore(New ManagementPath("root\WMI:bcdstore.FilePath=""" & file & """"))
        Assert.Equal(file, byPath.FilePath)
        Assert.Equal(file, New BcdStore(wmi, file).FilePath)
        Assert.Equal("BcdStore", byPath.SystemProperties.CLASS)
        Assert.Empty(byPath.SystemProperties.DERIVATION)
        Assert.Equal("\\" & Environment.MachineName & "\root\WMI:BcdStore.FilePath=""" & file & """", byPath.SystemProperties.PATH)

        Dim obj As ManagementBaseObject = Nothing
        byPath.CreateObject(A, Loader, obj)
        ' Wrapping an object of another class, here a boot object, is refused with
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New BcdStore(obj))
        Dim unknown As New BcdStore(Path.Combine(folder, "unknown"))
        ' Construction with an unknown store does not fail; the failure comes when FilePath is
        ' read.
        Assert.ThrowsAny(Of Exception)(Function() unknown.FilePath)

        Dim store As ManagementBaseObject = Nothing
        BcdStore.OpenStore(file, store)
        ' A BcdStore made from the embedded object returned by OpenStore has no Path, so its
        ' instance calls return False and clear obj, while byPath, bound to the same file by path,
        ' still finds A.
        Dim embedded As New BcdStore(store)
        Assert.False(embedded.OpenObject(A, obj))
        Assert.Null(obj)
        Assert.False(embedded.DeleteObject(A))
        Assert.Null(embedded.Path)
        Assert.True(byPath.OpenObject(A, obj))
    End Sub

    <Fact>
    Public Sub GetInstancesListsKnownStoresByConditionAndScope()
        Dim file As String = NewStore("BCD")
        Dim other As String = NewStore("other")
        ' The system store is listed with an empty FilePath next to the file stores.
        Assert.Contains("", FilePaths(BcdStore.GetInstances()))
        Assert.Contains(other, FilePaths(BcdStore.GetInstances({"FilePath"})))
        ' The condition accepts the value in double quotes as well as in single quotes, as on the
        ' next line.
        Assert.Equal({file}, FilePaths(BcdStore.GetInstances("FilePath = """ & file & """")))
        Assert.Equal({other}, FilePaths(BcdStore.GetInstances("FilePath='" & other & "'", {"FilePath"})))

        Dim all As BcdStore.BcdStoreCollection = BcdStore.GetInstances(wmi, New EnumerationOptions)
        Dim copies(all.Count - 1) As Object
        ' CopyTo must yield the stores in the same order as enumerating the collection.
        all.CopyTo(copies, 0)
        Assert.Equal(FilePaths(all), copies.Select(Function(c) DirectCast(c, BcdStore).FilePath))

        ' The scope argument comes first, then StaticScope, then root\WMI; the static methods use
        ' StaticScope alone.
        BcdStore.StaticScope = New ManagementScope
        Assert.ThrowsAny(Of Exception)(Function() BcdStore.GetInstances())
        ' An explicit scope is used in place of StaticScope, so this overload still filters
        ' correctly.
        Assert.Equal({file}, FilePaths(BcdStore.GetInstances(wmi, "FilePath='" & file & "'")))
        BcdStore.StaticScope = Nothing
        Assert.Contains(file, FilePaths(BcdStore.GetInstances()))
        Assert.ThrowsAny(Of Exception)(Function() BcdStore.OpenStore(file, Nothing))
    End Sub

    <Fact>
    Public Sub CreatedInstanceIsKnownOnceCommittedAndForgottenOnceDeleted()
        Dim file As String = Path.Combine(folder, "put")
        Dim condition As String = "FilePath='" & file & "'"
        Dim created As BcdStore = BcdStore.CreateInstance()
        created.LateBoundObject("FilePath") = file
        ' An instance that has only been created and given a FilePath is not listed until it is
        ' committed.
        Assert.Equal(0, BcdStore.GetInstances(condition).Count)
        created.CommitObject()
        Assert.Equal(1, BcdStore.GetInstances(condition).Count)
        Assert.True(created.CreateObject(A, Loader, Nothing))
        ' Creating an object through the committed instance writes the store file.
        Assert.True(IO.File.Exists(file))
        created.Delete()
        Assert.Equal(0, BcdStore.GetInstances(condition).Count)
        ' Committing after Delete lists the store again, this time through the PutOptions
        ' overload.
        created.CommitObject(New PutOptions)
        Assert.Equal(1, BcdStore.GetInstances(condition).Count)
    End Sub

    ''' <summary>
    ''' Each property's initial value equals its DefaultValue, so an unchanged Sample holds only
    ''' defaults.
    ''' </summary>
    Private Class Sample
        <DefaultValue(False)> Public Property Flag As Boolean
        <DefaultValue(DayOfWeek.Sunday)> Public Property Day As DayOfWeek
        <DefaultValue("")> Public Property Text As String = ""
    End Class

    ''' <summary>
    ''' The context of a Sample property that holds its default, so it should not be serialized.
    ''' </summary>
    Private Class DefaultContext
        Implements ITypeDescriptorContext
        ''' <summary>
        ''' A new Sample per context, so the property named by name always holds its default;
        ''' PropertyDescriptor and Instance are what the converter inspects.
        ''' </summary>
        Private ReadOnly sample As New Sample
        Private ReadOnly name As String

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
            Get
                Return sample
            End Get
        End Property
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
            Get
                Return TypeDescriptor.GetProperties(sample)(name)
            End Get
        End Property
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub ValueTypeConverterLeavesUnserializedValuesOut()
        Dim enums As New BcdStore.WMIValueTypeConverter(GetType(DayOfWeek))
        ' When the target type is the converter's own type, the value comes back unchanged.
        Assert.Equal(DayOfWeek.Monday, enums.ConvertTo(Nothing, Nothing, DayOfWeek.Monday, GetType(DayOfWeek)))
        ' With a context whose property holds its default, an enum converts to "NULL_ENUM_VALUE",
        ' a Boolean to an empty string and a string to an empty string even though "x" was passed,
        ' because the context decides and not the value; with no context, the value's own text is
        ' returned.
        Assert.Equal("NULL_ENUM_VALUE", enums.ConvertTo(New DefaultContext("Day"), Nothing, Nothing, GetType(String)))
        Assert.Equal("Monday", enums.ConvertTo(Nothing, Nothing, DayOfWeek.Monday, GetType(String)))
        Dim booleans As New BcdStore.WMIValueTypeConverter(GetType(Boolean))
        Assert.Equal("", booleans.ConvertTo(New DefaultContext("Flag"), Nothing, Nothing, GetType(String)))
        Assert.Equal("True", booleans.ConvertTo(Nothing, Nothing, True, GetType(String)))
        Dim strings As New BcdStore.WMIValueTypeConverter(GetType(String))
        Assert.Equal("", strings.ConvertTo(New DefaultContext("Text"), Nothing, "x", GetType(String)))
        Assert.Equal("x", strings.ConvertTo(Nothing, Nothing, "x", GetType(String)))
    End Sub
End Class
