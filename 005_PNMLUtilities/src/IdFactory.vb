' Hands out increasing integers per instance: each read of NextId advances the counter, so the
' first read gives 1 and the next gives 2.
''' <summary>
''' Yields unique integers starting from 1.
''' </summary>
Public Class IdFactory
    Private _id As Integer = 0

    Sub New()
    End Sub

    Public ReadOnly Property NextId() As Long
        Get
            _id += 1
            Return _id
        End Get
    End Property
End Class
