''' <summary>
''' The program's start. "merge OUTPUT INPUT..." merges SPS files; with no inputs SPSMerge asks
''' for them with its own dialog.
''' </summary>
Module main
    Sub Main(ByVal args() As String)
        If args.Length > 1 AndAlso args(0) = "merge" Then
            Dim inputs(args.Length - 3) As String
            Array.Copy(args, 2, inputs, 0, inputs.Length)
            Call New RSS.SPSMerge(inputs).export(Nothing, args(1))
        End If
    End Sub
End Module
