' Stand-in for WMI (Windows Management Instrumentation), whose System.Management throws
' NotImplementedException under Mono. It holds only what SOLORegister.GetComputerID calls, and
' answers "SELECT * FROM Win32_Processor" from this machine's /proc/cpuinfo.
Imports System.IO

Namespace System.Management

    Public Class ManagementObjectSearcher
        ' The fields of /proc/cpuinfo that identify a processor, on x86 and on Arm.
        Private Shared ReadOnly idFields() As String = {"vendor_id", "cpu family", "model", "stepping", _
            "CPU implementer", "CPU architecture", "CPU variant", "CPU part", "CPU revision"}
        Private query As String

        Public Sub New(ByVal queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' Only queries ending in FROM Win32_Processor are answered, and anything else throws
            ' NotSupportedException. The real searcher runs any WQL query through WMI.
            If Not query.EndsWith("FROM Win32_Processor", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException(query)
            End If
            Dim processors As New List(Of ManagementObject)
            For Each block As String In File.ReadAllText("/proc/cpuinfo").Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim fields As New Dictionary(Of String, String)
                For Each line As String In block.Split(vbLf)
                    Dim colon As Integer = line.IndexOf(":")
                    If colon > 0 Then
                        fields(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                    End If
                Next
                If fields.ContainsKey("processor") Then
                    Dim id As New List(Of String)
                    For Each name As String In idFields
                        If fields.ContainsKey(name) Then
                            id.Add(fields(name))
                        End If
                    Next
                    ' In this stub, ProcessorId joins cpuinfo fields with dashes, whereas WMI
                    ' reports a hexadecimal value read from the processor.
                    processors.Add(New ManagementObject(String.Join("-", id)))
                End If
            Next
            Return New ManagementObjectCollection(processors)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private items As List(Of ManagementObject)

        Friend Sub New(ByVal items As List(Of ManagementObject))
            Me.items = items
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Private processorId As String

        Friend Sub New(ByVal processorId As String)
            Me.processorId = processorId
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If propertyName <> "ProcessorId" Then
                    Throw New NotSupportedException(propertyName)
                End If
                Return processorId
            End Get
        End Property
    End Class

End Namespace
