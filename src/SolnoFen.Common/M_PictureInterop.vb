' Turns a managed Bitmap into an OLE IPictureDisp. It redraws the bitmap onto a 32-bpp
' premultiplied canvas, takes a GDI HBITMAP from that canvas, fills a PictureDesc and passes it to
' OleCreatePictureIndirect, which takes ownership of the handle. Every failure path returns
' Nothing rather than throwing.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports stdole

Friend Module M_PictureInterop

    ''' <summary>
    ''' Verpackt ein System.Drawing.Bitmap in ein OLE-IPictureDisp, das Inventor in
    ''' Button-Icon-Eigenschaften akzeptiert. Die Bitmap wird in eine 32-bpp-Kopie gezeichnet;
    ''' die Quell-Bitmap bleibt beim Aufrufer.
    ''' </summary>
    Friend Function f_bitmapToIPictureDisp(bmp As Bitmap) As stdole.IPictureDisp
        If bmp Is Nothing Then Return Nothing

        Try
            ' The canvas is disposed when this Using ends. That is fine, because GetHbitmap
            ' produces a separate GDI handle that outlives the managed canvas.
            Using canvas As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(canvas)
                    ' SourceCopy writes the source pixels, alpha included, as they are instead of
                    ' blending them onto the empty canvas. NearestNeighbor with Half offset keeps
                    ' the same-size 1:1 copy pixel-exact.
                    g.CompositingMode = CompositingMode.SourceCopy
                    g.CompositingQuality = CompositingQuality.HighQuality
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.DrawImage(bmp,
                                New Rectangle(0, 0, canvas.Width, canvas.Height),
                                New Rectangle(0, 0, bmp.Width, bmp.Height),
                                GraphicsUnit.Pixel)
                End Using

                ' Transparent black is the background that GetHbitmap uses for transparent areas.
                Dim hBmp As IntPtr = canvas.GetHbitmap(Color.FromArgb(0, 0, 0, 0))

                Dim iid As Guid
                Dim desc As PictureDesc
                desc = New PictureDesc()
                ' OLE checks this byte count. On 64-bit it is 4 + 4 + 8 + 8 = 24 bytes; on 32-bit
                ' it is 16.
                desc.Size = Marshal.SizeOf(GetType(PictureDesc))
                ' Type 1 makes OLE read Handle as an HBITMAP; a zero Palette means none.
                desc.PictureType = 1
                desc.Handle = hBmp
                desc.Palette = IntPtr.Zero
                iid = _IID_IPictureDisp

                ' Mit fOwn = True übernimmt das IPicture den HBITMAP; nur bei Fehlschlag selbst freigeben.
                Try
                    ' Because PreserveSig is False, a failing HRESULT surfaces as an exception and
                    ' lands in the Catch below.
                    Return CType(OleCreatePictureIndirect(desc, iid, True), IPictureDisp)
                Catch
                    Try
                        DeleteObject(hBmp)
                    Catch
                    End Try
                    Return Nothing
                End Try
            End Using
        Catch
            ' This is reached for a bitmap with zero width or height, for example, since new
            ' Bitmap rejects that size.
            Return Nothing
        End Try
    End Function

    <DllImport("oleaut32.dll", EntryPoint:="OleCreatePictureIndirect", ExactSpelling:=True, PreserveSig:=False)>
    Private Function OleCreatePictureIndirect(ByRef lpPictDesc As PictureDesc,
                                              ByRef riid As Guid,
                                              <MarshalAs(UnmanagedType.Bool)> fOwn As Boolean) As <MarshalAs(UnmanagedType.Interface)> Object
    End Function

    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Private Function DeleteObject(hObj As IntPtr) As Boolean
    End Function

    Private ReadOnly _IID_IPictureDisp As New Guid("{7BF80981-BF32-101A-8BBB-00AA00300CAB}")

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PictureDesc
        Public Size As Integer
        Public PictureType As Integer
        Public Handle As IntPtr
        Public Palette As IntPtr
    End Structure

End Module
