' Stand-in for the maker's NORVORA helper extensions: only the members the plug-in calls.
Imports System.Runtime.CompilerServices

Namespace NORVORA
    Public Module Extensions
        <Extension> Public Function IsNullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        <Extension> Public Function FormatWith(format As String, ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function

        ''' <summary>Groups of at most size items, in order.</summary>
        <Extension> Public Iterator Function SplitEnumerable(Of T)(source As IEnumerable(Of T), size As Integer) As IEnumerable(Of List(Of T))
            Dim group As New List(Of T)
            For Each item In source
                group.Add(item)
                If group.Count = size Then
                    Yield group
                    group = New List(Of T)
                End If
            Next
            If group.Count > 0 Then Yield group
        End Function

        <Extension> Public Function LastWriteTime(asm As Reflection.Assembly) As Date
            Return IO.File.GetLastWriteTime(asm.Location)
        End Function

        <Extension> Public Function AssemblyVersion(asm As Reflection.Assembly) As Version
            Return asm.GetName().Version
        End Function
    End Module
End Namespace
