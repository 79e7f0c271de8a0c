''' <summary>
''' Holds one boot entry as name, GUID, device and default flag; BootDevice is not serialized.
''' </summary>
<Serializable()> _
Public Class OperatingSystem
    Public Name As String
    Public GUID As String
    <Xml.Serialization.XmlIgnore()> Public BootDevice As String = String.Empty
    Public defaultOS As Boolean = False

    Public Overrides Function ToString() As String
        Return Name & ":" & GUID & ":" & BootDevice
    End Function

End Class
