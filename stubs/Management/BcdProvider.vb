' Part of the System.Management stand-in (see Management.vb): the repository of root\WMI, with
' the class BcdStore, and the BCD provider's work behind its methods. A store is known by its
' FilePath; "" is the system store, kept in memory while the process runs. A store file holds one
' boot object a line: its Id, a space and its Type.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Management

    Friend Module BcdProvider
        Friend Const NamespaceName As String = "root\WMI"
        Friend Const StoreClass As String = "BcdStore"
        Private Const ObjectClass As String = "BcdObject"
        ' CopyObject and CopyObjects give the copies new Ids with this flag.
        Private Const CreateNewId As UInt32 = 1

        ''' <summary>
        ''' The stores created, opened or put in this process, the system store first.
        ''' </summary>
        Friend ReadOnly Known As New List(Of String) From {""}
        ''' <summary>
        ''' The system store lives only in this dictionary and is gone when the process ends, unlike
        ''' the real system BCD store, which persists across runs.
        ''' </summary>
        Private ReadOnly systemStore As New Dictionary(Of String, UInt32)(StringComparer.OrdinalIgnoreCase)
        Private systemPartition As String

        Friend Sub CheckClass(ByVal namespacePath As String, ByVal className As String)
            ' A wrong namespace or class throws InvalidOperationException here, where WMI reports
            ' it with a ManagementException.
            If Not String.Equals(namespacePath, NamespaceName, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Invalid namespace")
            If Not String.Equals(className, StoreClass, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Invalid class")
        End Sub

        Friend Sub MakeKnown(ByVal filePath As String)
            If Not Known.Contains(filePath) Then Known.Add(filePath)
        End Sub

        Friend Function RelativePath(ByVal obj As ManagementBaseObject) As String
            Dim keys() As String
            Select Case obj.ClassName
                Case StoreClass
                    keys = {"FilePath"}
                Case ObjectClass
                    keys = {"Id", "StoreFilePath"}
                Case Else
                    Return Nothing
            End Select
            If keys.Any(Function(k) Not obj.Values.ContainsKey(k)) Then Return Nothing
            Return obj.ClassName & "." & String.Join(",", keys.Select(Function(k) k & "=""" & CStr(obj.Values(k)) & """"))
        End Function

        ''' <summary>
        ''' The known stores, filtered by a condition of the form FilePath = "x" (or 'x'). Each holds
        ''' FilePath when all properties are asked for, when it is selected, or when the results must
        ''' be locatable (FilePath is the key).
        ''' </summary>
        Friend Function Instances(ByVal scope As ManagementScope, ByVal condition As String, ByVal selectedProperties() As String, ByVal options As EnumerationOptions) As List(Of ManagementObject)
            Dim filter As Match = Regex.Match(If(condition, ""), "^\s*FilePath\s*=\s*(?:""(.*)""|'(.*)')\s*$", RegexOptions.IgnoreCase)
            ' Only an equality test on FilePath is accepted; WQL in WMI also takes other operators
            ' and combined conditions.
            If Not String.IsNullOrEmpty(condition) AndAlso Not filter.Success Then Throw New InvalidOperationException("Invalid query")
            Dim holdsFilePath As Boolean = selectedProperties Is Nothing OrElse options.EnsureLocatable OrElse selectedProperties.Contains("FilePath", StringComparer.OrdinalIgnoreCase)
            Dim result As New List(Of ManagementObject)
            For Each filePath As String In Known
                If filter.Success AndAlso Not String.Equals(filePath, filter.Groups(1).Value & filter.Groups(2).Value, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim obj As New ManagementObject(scope, Nothing, Nothing)
                obj.BindTo(filePath, holdsFilePath)
                result.Add(obj)
            Next
            Return result
        End Function

        Private Function StoreExists(ByVal filePath As String) As Boolean
            Return filePath = "" OrElse File.Exists(filePath)
        End Function

        ''' <summary>
        ''' A store's objects by Id: the system store itself, or what its file holds (none if the
        ''' file is missing).
        ''' </summary>
        Private Function Load(ByVal filePath As String) As Dictionary(Of String, UInt32)
            If filePath = "" Then Return systemStore
            Dim objects As New Dictionary(Of String, UInt32)(StringComparer.OrdinalIgnoreCase)
            If File.Exists(filePath) Then
                ' A store file here is plain text, one "Id Type" line per object, and lines that
                ' do not split into two parts are skipped; a real BCD store file is a registry
                ' hive.
                For Each line As String In File.ReadAllLines(filePath)
                    Dim parts() As String = line.Split(" "c)
                    If parts.Length = 2 Then objects(parts(0)) = UInt32.Parse(parts(1))
                Next
            End If
            Return objects
        End Function

        Private Sub Write(ByVal filePath As String, ByVal objects As Dictionary(Of String, UInt32))
            File.WriteAllLines(filePath, objects.Select(Function(o) o.Key & " " & o.Value))
        End Sub

        Private Function StoreObject(ByVal filePath As String) As ManagementBaseObject
            Dim store As New ManagementBaseObject(StoreClass)
            store("FilePath") = filePath
            Return store
        End Function

        Private Function BootObject(ByVal storeFilePath As String, ByVal id As String, ByVal type As UInt32) As ManagementBaseObject
            Dim obj As New ManagementBaseObject(ObjectClass)
            obj("Id") = id
            obj("StoreFilePath") = storeFilePath
            obj("Type") = type
            Return obj
        End Function

        Friend Function InvokeStatic(ByVal methodName As String, ByVal inParams As ManagementBaseObject) As ManagementBaseObject
            Dim out As New ManagementBaseObject("__PARAMETERS")
            Dim file As String = If(inParams Is Nothing, Nothing, CStr(inParams("File")))
            Dim ok As Boolean = True
            Select Case methodName
                Case "CreateStore"
                    ok = Not StoreExists(file)
                    If ok Then
                        Write(file, New Dictionary(Of String, UInt32))
                        MakeKnown(file)
                        out("Store") = StoreObject(file)
                    End If
                Case "OpenStore"
                    ok = StoreExists(file)
                    If ok Then
                        MakeKnown(file)
                        out("Store") = StoreObject(file)
                    End If
                Case "ExportStore"
                    ' Export writes the in-memory system store as those text lines, not as the
                    ' hive file the real provider writes.
                    Write(file, systemStore)
                Case "ImportStore", "ImportStoreWithFlags"
                    ok = file <> "" AndAlso StoreExists(file)
                    If ok Then
                        Dim objects As Dictionary(Of String, UInt32) = Load(file)
                        systemStore.Clear()
                        For Each o As KeyValuePair(Of String, UInt32) In objects
                            systemStore.Add(o.Key, o.Value)
                        Next
                    End If
                Case "DeleteSystemStore"
                    systemStore.Clear()
                Case "SetSystemStoreDevice"
                    systemPartition = CStr(inParams("Partition"))
                Case "GetSystemPartition"
                    ok = systemPartition IsNot Nothing
                    out("Partition") = systemPartition
                Case "GetSystemDisk"
                    ok = systemPartition IsNot Nothing
                    If ok Then out("Disk") = systemPartition.Substring(0, Math.Max(0, systemPartition.LastIndexOf("\"c)))
                Case Else
                    ' An unknown method throws InvalidOperationException, where WMI throws a
                    ' ManagementException.
                    Throw New InvalidOperationException("Invalid method: " & methodName)
            End Select
            out("ReturnValue") = ok
            Return out
        End Function

        ''' <summary>
        ''' Runs a method on the store filePath; a file store's changes are written back to its file.
        ''' </summary>
        Friend Function InvokeInstance(ByVal filePath As String, ByVal methodName As String, ByVal inParams As ManagementBaseObject) As ManagementBaseObject
            Dim out As New ManagementBaseObject("__PARAMETERS")
            Dim objects As Dictionary(Of String, UInt32) = Load(filePath)
            Dim id As String = CStr(inParams("Id"))
            Dim ok As Boolean = True
            Select Case methodName
                Case "OpenObject"
                    ok = objects.ContainsKey(id)
                    If ok Then out("Object") = BootObject(filePath, id, objects(id))
                Case "CreateObject"
                    ok = Not objects.ContainsKey(id)
                    If ok Then
                        objects(id) = CUInt(inParams("Type"))
                        out("Object") = BootObject(filePath, id, objects(id))
                    End If
                Case "DeleteObject"
                    ok = objects.Remove(id)
                Case "CopyObject"
                    Dim source As Dictionary(Of String, UInt32) = Load(CStr(inParams("SourceStoreFile")))
                    Dim sourceId As String = CStr(inParams("SourceId"))
                    Dim newId As String = If((CUInt(inParams("Flags")) And CreateNewId) <> 0, Guid.NewGuid.ToString("B"), sourceId)
                    ok = source.ContainsKey(sourceId) AndAlso Not objects.ContainsKey(newId)
                    If ok Then
                        objects(newId) = source(sourceId)
                        out("Object") = BootObject(filePath, newId, objects(newId))
                    End If
                Case "CopyObjects"
                    ok = StoreExists(CStr(inParams("SourceStoreFile")))
                    Dim newIds As Boolean = (CUInt(inParams("Flags")) And CreateNewId) <> 0
                    For Each o As KeyValuePair(Of String, UInt32) In Load(CStr(inParams("SourceStoreFile"))).ToList
                        Dim newId As String = If(newIds, Guid.NewGuid.ToString("B"), o.Key)
                        If o.Value = CUInt(inParams("Type")) AndAlso Not objects.ContainsKey(newId) Then objects(newId) = o.Value
                    Next
                Case "EnumerateObjects"
                    out("Objects") = objects.Where(Function(o) o.Value = CUInt(inParams("Type"))).Select(Function(o) BootObject(filePath, o.Key, o.Value)).ToArray
                Case Else
                    Throw New InvalidOperationException("Invalid method: " & methodName)
            End Select
            If filePath <> "" AndAlso ok AndAlso methodName <> "OpenObject" AndAlso methodName <> "EnumerateObjects" Then Write(filePath, objects)
            out("ReturnValue") = ok
            Return out
        End Function
    End Module

End Namespace
