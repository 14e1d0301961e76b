Imports System.Drawing
Imports System.Drawing.Imaging

Namespace SyvoNia
''' <summary>
''' A chart drawn off screen: one ZedGraph pane of the given size, rendered to an image in memory
''' or to a file.
''' </summary>
Public Class Graph

    Public Enum ImageTypes
        jpeg = 0
        png = 1
        gif = 2
        bmp = 3
    End Enum

    Private mvarPane As GraphPane

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
        If Width <= 0 Then Width = 640
        If Height <= 0 Then Height = 480
        mvarPane = New GraphPane(New RectangleF(0, 0, Width, Height), "", "", "")
    End Sub

    Public ReadOnly Property GraphPane() As GraphPane
        Get
            Return mvarPane
        End Get
    End Property

    ''' <summary>
    ''' Fits the axes to the curves; call after all curves are added.
    ''' </summary>
    Public Sub AxisChange()
        Using bm As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bm)
                mvarPane.AxisChange(g)
            End Using
        End Using
    End Sub

    Public Function GenerateImage() As Image
        Return mvarPane.GetImage()
    End Function

    Public Sub SaveToImage(ByVal FileName As String, ByVal ImageType As ImageTypes)
        Dim fmt As ImageFormat
        Select Case ImageType
            Case ImageTypes.png
                fmt = ImageFormat.Png
            Case ImageTypes.gif
                fmt = ImageFormat.Gif
            Case ImageTypes.bmp
                fmt = ImageFormat.Bmp
            Case Else
                fmt = ImageFormat.Jpeg
        End Select
        Using img As Image = GenerateImage()
            img.Save(FileName, fmt)
        End Using
    End Sub

End Class
End Namespace
