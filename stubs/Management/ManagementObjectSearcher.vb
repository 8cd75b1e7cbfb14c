' Stand-in for WMI's System.Management (no Linux machine has WMI, and Mono's throws
' NotImplementedException): a Win32_Processor query answers one processor object whose
' NumberOfCores is this machine's core count.
Namespace System.Management
    Public Class ManagementBaseObject
        Private ReadOnly properties As Dictionary(Of String, Object)

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            properties = values
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly queryString As String

        Public Sub New(ByVal queryString As String)
            Me.queryString = queryString
        End Sub

        Public Function [Get]() As ManagementBaseObject()
            If Not queryString.EndsWith("Win32_Processor", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("System.Management stand-in: only Win32_Processor is answered: " & queryString)
            Return {New ManagementBaseObject(New Dictionary(Of String, Object) From {{"NumberOfCores", Environment.ProcessorCount}})}
        End Function
    End Class
End Namespace
