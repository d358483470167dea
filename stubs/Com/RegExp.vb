' Stand-in for the COM server VBScript.RegExp, handing the work on to System.Text.RegularExpressions.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

<ProgId("VBScript.RegExp")>
Public Class RegExp
    Public Property [Global] As Boolean
    Public Property Pattern As String

    ''' <summary>The matches, each with its Value: all of them when Global is set, else the first.</summary>
    Public Function Execute(sourceString As String) As Object
        Dim matches = Regex.Matches(sourceString, Pattern)
        If [Global] Then Return matches
        Return matches.Cast(Of Match)().Take(1).ToList()
    End Function
End Class
