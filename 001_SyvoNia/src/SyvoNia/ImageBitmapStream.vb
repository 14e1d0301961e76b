' Turns a stream of raw pixel bytes, written row by row, into JPEG images. Write collects bytes
' into a frame buffer sized by Init. Each time exactly one frame's worth has arrived, it wraps the
' pixels in a Bitmap, encodes them with ImageToByte2 and raises ImageReady with the JPEG bytes.
' Init must run before any Write, either directly or through the sizing constructor, because it
' allocates the buffers and computes the row strides.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SyvoNia

   ''' <summary>
   ''' Carries one encoded frame to ImageReady handlers as JPEG bytes.
   ''' </summary>
   Public Class ImageReadyEventArgs
      Inherits EventArgs

      Private m_Image As Byte()
      Public Property Image() As Byte()
         Get
            Return m_Image
         End Get
         Set(ByVal value As Byte())
            m_Image = value
         End Set
      End Property

   End Class

   Public Class ImageBitmapStream
      Inherits Stream

      Public Event ImageReady As EventHandler(Of ImageReadyEventArgs)

      ''' <summary>
      ''' Total bytes accepted by Write across all frames; Length and Position both report it.
      ''' </summary>
      Dim _length As Long = 0
      Dim _frameCount As Long = 0

      ''' <summary>
      ''' Holds one frame as tightly packed rows of stride bytes. bitmapBufPos is how far it is
      ''' filled.
      ''' </summary>
      Dim bitmapBuf As Byte()
      Dim alignedBitmapBuf As Byte()
      Dim bitmapBufPos As Integer = 0
      Dim width As Integer
      Dim height As Integer
      Dim stride As Integer
      Dim alignedStride As Integer
      Dim pxFormat As Drawing.Imaging.PixelFormat

      Public Sub New()
      End Sub

      Public Sub New(width As Integer, height As Integer, pxFormat As Drawing.Imaging.PixelFormat)
         Init(width, height, pxFormat)
      End Sub

      Public Sub Init(width As Integer, height As Integer, pxFormat As Drawing.Imaging.PixelFormat)
         Me.width = width
         Me.height = height
         Me.pxFormat = pxFormat
         CalcStride(width, pxFormat)
         bitmapBuf = New Byte(height * stride - 1) {}
         ' Padding is needed only when the packed row length is not a multiple of 4; otherwise the
         ' packed buffer goes to Bitmap unchanged.
         If Not (stride = alignedStride) Then
            alignedBitmapBuf = New Byte(height * alignedStride - 1) {}
         End If
      End Sub

      ''' <summary>
      ''' Bitmap expects each row's stride rounded up to a multiple of 4. For 24-bit pixels and
      ''' width 1001, stride is 3003, residual is 3 and alignedStride is 3004. With 32-bit pixels
      ''' both values are always equal.
      ''' </summary>
      Private Sub CalcStride(width As Integer, pxFormat As Drawing.Imaging.PixelFormat)
         Dim bitsPerPixel = Drawing.Image.GetPixelFormatSize(pxFormat)
         ' find stride (DWORD aligned bytes of row)
         stride = CInt(width * bitsPerPixel / 8.0)
         Dim residual As Integer = stride Mod 4
         alignedStride = stride + (If(residual = 0, 0, 4 - residual))
      End Sub

      Public Overrides ReadOnly Property CanRead() As Boolean
         Get
            Return False
         End Get
      End Property

      Public Overrides ReadOnly Property CanSeek() As Boolean
         Get
            Return False
         End Get
      End Property

      Public Overrides ReadOnly Property CanWrite() As Boolean
         Get
            Return True
         End Get
      End Property

      Public Overrides Sub Flush()
      End Sub

      Public Overrides ReadOnly Property Length() As Long
         Get
            Return _length
         End Get
      End Property

      Public Overrides Property Position() As Long
         Get
            Return _length
         End Get
         Set(value As Long)
            Throw New NotImplementedException()
         End Set
      End Property

      Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
         Throw New NotImplementedException()
      End Function

      Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
         Throw New NotImplementedException()
      End Function

      Public Overrides Sub SetLength(value As Long)
         Throw New NotImplementedException()
      End Sub

      Public Overrides Sub Write(ByVal buffer__1 As Byte(), offset As Integer, count As Integer)
         If buffer__1 Is Nothing Then
            Throw New InvalidOperationException("Bitmap stream is not initialized")
         End If
         ' Each pass copies at most what the current frame still lacks. With a 640x480 32-bit
         ' frame of 1,228,800 bytes, a 2,000,000-byte write into an empty buffer completes one
         ' frame, raises ImageReady, and keeps 771,200 bytes as the start of the next frame.
         While count > 0
            Dim cnt As Integer = bitmapBuf.Length - bitmapBufPos
            If count < cnt Then
               cnt = count
            End If
            Buffer.BlockCopy(buffer__1, offset, bitmapBuf, bitmapBufPos, cnt)
            bitmapBufPos += cnt
            _length += cnt
            offset += cnt
            count -= cnt
            If bitmapBufPos = bitmapBuf.Length Then
               ' frame is ready
               Dim frmBuf As Byte() = bitmapBuf
               If Not stride = alignedStride Then
                  ' copy to aligned buffer
                  For y As Integer = 0 To height - 1
                     ' Padding bytes are never written, so they stay zero from allocation.
                     Buffer.BlockCopy(bitmapBuf, y * stride, alignedBitmapBuf, y * alignedStride, stride)
                  Next
                  frmBuf = alignedBitmapBuf
               End If
               ' Pinned because the Bitmap reads pixels straight from this address instead of
               ' copying them; the handle is freed only after encoding finishes.
               Dim gch As GCHandle = GCHandle.Alloc(frmBuf, GCHandleType.Pinned)
               Try
                  Dim bmp As New Bitmap(width, height, alignedStride, pxFormat, gch.AddrOfPinnedObject())
                  Dim m_Args As New ImageReadyEventArgs()

                  m_Args.Image = ImageBitmapStream.ImageToByte2(bmp)

                  ' Handlers run synchronously on the thread calling Write.
                  RaiseEvent ImageReady(Me, m_Args)

                  bmp.Dispose()
               Finally
                  gch.Free()
               End Try
               _frameCount += 1
               ' The same buffers are reused for the next frame, so handlers receive only the
               ' separate JPEG copy.
               bitmapBufPos = 0


            End If
         End While
      End Sub

      Public Shared Function ImageToByte2(ByVal img As Image) As Byte()
         Dim byteArray As Byte() = New Byte(-1) {}
         Using stream As New MemoryStream()
            ' ToArray still returns the contents after the MemoryStream is closed.
            img.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)
            stream.Close()

            byteArray = stream.ToArray()
         End Using
         Return byteArray
      End Function


   End Class

End Namespace
