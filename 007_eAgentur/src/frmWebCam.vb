''' <summary>
''' Shows a live webcam preview and keeps grabbing frames until a barcode is read, then closes with
''' OK and exposes the decoded text through Barcode. Showing the form starts the camera, which draws
''' into the livestream control's window. ProcessFrame copies that window's pixels and hands them to
''' ScanBarcode through StartInThread. ScanBarcode calls back to the UI thread through Invoke,
''' either to request the next frame or to close the dialog, so frames are chained one after
''' another.
''' </summary>
Public Class frmWebCam

    Private Declare Function BitBlt Lib "GDI32.DLL" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As System.Int32) As Boolean

    Private WithEvents WebCam As clWebCam

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        Me.SetTitle("Webcam")
    End Sub

    Public Sub New()
        InitializeComponent()
        Me.Initialized = True
    End Sub


    ''' <summary>
    ''' Returns Nothing when the user cancels, no camera is found, or the read barcode text is
    ''' empty; otherwise it returns the decoded text.
    ''' </summary>
    Shared Function GetBarcode(Parent As Form) As String

        Dim frm As New frmWebCam
        If frm.ShowDialogWithPos(Parent) = DialogResult.Cancel OrElse String.IsNullOrEmpty(frm.Barcode) Then
            Return Nothing
        Else
            Return frm.Barcode
        End If

    End Function

    Private Sub StartStream()

        Try
            Dim webCameras As New clWebCam.clWebCamList

            If webCameras.Devices.Count = 0 Then
                ShowError(_T("Es wurde keine Webcam an diesem Rechner gefunden.", Nothing))
                CloseDialog(Windows.Forms.DialogResult.Cancel)
                Exit Sub
            End If

            WebCam = New clWebCam(livestream.Width, livestream.Height, 30, 0, livestream.Handle.ToInt32)
            If WebCam.Start = False Then
                ShowError(_T("No device found!", Nothing))
                CloseDialog(Windows.Forms.DialogResult.Cancel)
                Exit Sub
            Else
                ProcessFrame()
            End If


        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

    End Sub

    Public Property Barcode As String

    Private nScans As Integer = 0

    Private Sub frmWebCam_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        StartStream()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        CloseDialog(Windows.Forms.DialogResult.Cancel)
    End Sub

    Private Sub ScanBarcode(bmp As Bitmap)
        Try
            ' Resets the counter before it would overflow; only its parity is used, to flip the
            ' status indicator between "o." and ".o" on each scan.
            If nScans = Integer.MaxValue Then
                nScans = 0
            End If
            nScans += 1
            Dim d0 = Now
            Dim rd = clDMSTools.ReadBarcodeFromPage(bmp)
            Me.Invoke(
                Sub()
                    lblStatus.Text = "Scan: " & If(nScans Mod 2 = 0, ".o", "o.") & " - Dauer: " & (Now - d0).TotalMilliseconds.ToString("N") & "ms"
                End Sub
            )


            ' The dialog may have closed while decoding ran, so stopping here ends the frame loop
            ' instead of working on a closed form.
            If WebCam.Running = False OrElse Me.IsHandleCreated = False Then
                Exit Sub
            End If

            If rd.Count = 0 Then
                Me.Invoke(Sub() ProcessFrame())
            Else

                ' When one frame yields several barcodes, only the first entry is used.
                Barcode = rd.First().Value.Data
                Me.Invoke(Sub() CloseDialog(Windows.Forms.DialogResult.OK))

            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub CloseDialog(nResult As DialogResult)
        If WebCam IsNot Nothing Then
            ' Stops the camera before closing; ScanBarcode and ProcessFrame check Running and the
            ' form handle before each step.
            WebCam.Terminate()
        End If
        Me.DialogResult = nResult
        Me.Close()
    End Sub

    Private Sub ProcessFrame()

        Try

            If WebCam.Running = False OrElse Me.IsHandleCreated = False Then
                Exit Sub
            End If
            ' The lambda both captures and decodes the frame; ScanBarcode later calls ProcessFrame
            ' again through Invoke for the next frame.
            StartInThread(Sub() ScanBarcode(GetFrameFromControl(livestream, New Rectangle(0, 0, livestream.Width, livestream.Height))))

        Catch ex As Exception
            LogException("frmWebCam.ProcessFrame", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the pixels currently drawn in the control's window, where the camera renders, rather
    ''' than reading its Image; rect selects the source area, which is copied to the canvas origin.
    ''' </summary>
    Public Shared Function GetFrameFromControl(ByVal src As PictureBox, ByVal rect As RectangleF) As Bitmap
        Dim srcDc As Graphics = src.CreateGraphics()

        Dim canvas As Bitmap = New Bitmap(src.Width, src.Height, srcDc)

        Dim destDc As Graphics = Graphics.FromImage(canvas)


        Dim srcHdc As IntPtr = srcDc.GetHdc()
        Dim destHdc As IntPtr = destDc.GetHdc()

        ' &HCC0020 is the GDI SRCCOPY raster operation, a plain pixel copy.
        BitBlt(destHdc, 0, 0, rect.Width, rect.Height, srcHdc, rect.X, rect.Y, &HCC0020)

        Dim output As Bitmap = canvas.Clone()

        ' Both device context handles are released before their Graphics objects are disposed.
        srcDc.ReleaseHdc(srcHdc)
        destDc.ReleaseHdc(destHdc)

        srcDc.Dispose()
        destDc.Dispose()

        Return output

    End Function
End Class
