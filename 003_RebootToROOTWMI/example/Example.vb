' Example of the BcdStore library: creates a store file, binds BcdStore to it, creates two boot
' objects, enumerates them, copies one into the system store and exports the system store.
Imports System.IO
Imports System.Management
Imports Reboot_To.ROOT.WMI

Module Example
    Const OsLoader As UInt32 = &H10200003UI

    Sub Main()
        Dim folder As String = Path.Combine(Path.GetTempPath, "BcdStoreExample")
        Directory.CreateDirectory(folder)
        Dim storeFile As String = Path.Combine(folder, "BCD")
        Dim exportFile As String = Path.Combine(folder, "BCD-system")
        File.Delete(storeFile)

        ' The static methods reach WMI through StaticScope only.
        Dim scope As New ManagementScope
        scope.Path.NamespacePath = "root\WMI"
        BcdStore.StaticScope = scope

        Dim store As ManagementBaseObject = Nothing
        Console.WriteLine("CreateStore(" & storeFile & "): " & BcdStore.CreateStore(storeFile, store))
        Dim bcd As New BcdStore(storeFile)
        Console.WriteLine("Bound to: " & bcd.FilePath)

        Dim obj As ManagementBaseObject = Nothing
        For Each id As String In {"{6a1c3e52-8d4f-4b1e-9f3a-0c2d7e5b9a11}", "{6a1c3e52-8d4f-4b1e-9f3a-0c2d7e5b9a12}"}
            Console.WriteLine("CreateObject(" & id & "): " & bcd.CreateObject(id, OsLoader, obj))
        Next

        Dim objects() As ManagementBaseObject = Nothing
        Console.WriteLine("EnumerateObjects: " & bcd.EnumerateObjects(OsLoader, objects))
        For Each o As ManagementBaseObject In objects
            Console.WriteLine("  " & CStr(o("Id")) & " type " & Hex(o("Type")))
        Next

        Dim system As New BcdStore("")
        Console.WriteLine("CopyObject into the system store: " & system.CopyObject(0, "{6a1c3e52-8d4f-4b1e-9f3a-0c2d7e5b9a11}", storeFile, obj))
        Console.WriteLine("ExportStore(" & exportFile & "): " & BcdStore.ExportStore(exportFile))
        Console.WriteLine(File.ReadAllText(exportFile))
    End Sub
End Module
