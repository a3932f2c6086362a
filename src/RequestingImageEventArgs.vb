''' <summary>
''' Carries an image name to a handler, which may fill Bytes with its data.
''' </summary>
Public Class RequestingImageEventArgs
    Inherits EventArgs

#Region "Properties"
    Public ReadOnly Property ImageName As String

    Public Property Bytes As Byte()
#End Region

    Public Sub New(strImageName As String)
        ImageName = strImageName
    End Sub
End Class
