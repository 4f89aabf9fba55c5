''' <summary>
''' Application-wide setup. The connection strings name their files relative to |DataDirectory|.
''' </summary>
Public Class CApplicationManager

    ''' <summary>
    ''' Keeps a DataDirectory that the AppDomain already has, otherwise sets it to the program's own
    ''' folder.
    ''' </summary>
    Public Shared Sub Initialize()
        If AppDomain.CurrentDomain.GetData("DataDirectory") Is Nothing Then
            AppDomain.CurrentDomain.SetData("DataDirectory", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    Public Shared ReadOnly Property DataDirectory As String
        Get
            Return AppDomain.CurrentDomain.GetData("DataDirectory")
        End Get
    End Property

End Class
