' Stand-in for the COM server Scripting.Dictionary.
Imports System.Runtime.InteropServices

<ProgId("Scripting.Dictionary")>
Public Class Dictionary
    Private ReadOnly Items As New Collections.Generic.Dictionary(Of Object, Object)

    ''' <summary>
    ''' Write-only here; Scripting.Dictionary's Item is also readable.
    ''' </summary>
    Default Public WriteOnly Property Item(Key As Object) As Object
        Set(value As Object)
            Items(Key) = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
End Class
