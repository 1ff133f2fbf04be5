Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Forms
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Threading

Namespace Imaging.WPF
Module modImaging
	''' <summary>
	''' Releases a GDI object handle, such as one returned by Bitmap.GetHbitmap.
	''' </summary>
	<DllImport("gdi32.dll")> _
	Public Function DeleteObject(
		ByVal hObject As IntPtr) As Int32
	End Function

	Public Function ControlToImageSource(control As Visual) As ImageSource
		'https://stackoverflow.com/questions/7456970/convert-wpf-control-to-imagesource

		Dim DesBounds As Rect = VisualTreeHelper.GetDescendantBounds(control)

		' Size comes from the descendant bounds at 96 dpi, so 1 unit is 1 pixel; CInt rounds, e.g.
		' 100.6 x 40.4 gives 101 x 40.
		Dim rtb As RenderTargetBitmap = New RenderTargetBitmap(CInt(DesBounds.Width), CInt(DesBounds.Height), 96.0, 96.0, PixelFormats.Pbgra32)
		' This is the draw context of the RenderTargetBitmap
		Dim dv As DrawingVisual = New DrawingVisual()
		Using dc = dv.RenderOpen()
			Dim vb As New VisualBrush(control)
			dc.DrawRectangle(vb, Nothing, New Rect(New Point(), DesBounds.Size))

			ControlToImageSource = rtb

		End Using  'Using dv
		' Render runs after the Using block because the DrawingVisual's content is only committed
		' once its DrawingContext is closed.
		rtb.Render(dv)
	End Function

	Public Function SaveJpg(ByVal BitmapSource As BitmapSource, fi As FileInfo, QualityPercent As Integer) As Boolean
		Dim fs As FileStream
		Dim pSuccess As Boolean = False
		If BitmapSource Is Nothing Then
			SaveJpg = False
		Else
			' FileMode.Create overwrites an existing file. The file exists before encoding, so a
			' failed encode still leaves it behind.
			fs = New FileStream(fi.FullName, FileMode.Create)
			' Encoder errors are swallowed and reported only as False. Errors opening the stream
			' are not caught.
			Try
				Dim JpegEncoder As New JpegBitmapEncoder
				JpegEncoder.Frames.Add(BitmapFrame.Create(BitmapSource))

				' QualityLevel accepts 1 to 100. Out-of-range values throw inside the Try, so the
				' result is False.
				JpegEncoder.QualityLevel = QualityPercent

				JpegEncoder.Save(fs)
				pSuccess = True

			Catch ex As Exception
			Finally
				fs.Close()
			End Try
			SaveJpg = pSuccess
		End If
	End Function

	Public Function SavePng(ByVal BitmapSource As BitmapSource, fi As FileInfo) As Boolean
		Dim fs As FileStream
		Dim pSuccess As Boolean = False
		If BitmapSource Is Nothing Then
			SavePng = False
		Else
			fs = New FileStream(fi.FullName, FileMode.Create)
			Try
				Dim LosslessEncoder As New PngBitmapEncoder
				LosslessEncoder.Frames.Add(BitmapFrame.Create(BitmapSource))

				LosslessEncoder.Save(fs)
				pSuccess = True

			Catch ex As Exception
			Finally
				fs.Close()
			End Try
			SavePng = pSuccess
		End If
	End Function

	Public Function SaveBmp(ByVal BitmapSource As BitmapSource, fi As FileInfo) As Boolean
		Dim fs As FileStream
		Dim pSuccess As Boolean = False
		If BitmapSource Is Nothing Then
			SaveBmp = False
		Else
			fs = New FileStream(fi.FullName, FileMode.Create)
			Try
				Dim LosslessEncoder As New BmpBitmapEncoder
				LosslessEncoder.Frames.Add(BitmapFrame.Create(BitmapSource))

				LosslessEncoder.Save(fs)
				pSuccess = True

			Catch ex As Exception
			Finally
				fs.Close()
			End Try
			SaveBmp = pSuccess
		End If
	End Function

	''' <summary>
	''' Conversion from Bitmap to BitmapSource for WPF (Windows Presentations Foundation).
	''' </summary>
	''' <example>
	''' <code>
	''' Dim bm1 As Bitmap = New Bitmap(MyFile)
	''' Dim bm As Bitmap = Bitmap.FromFile(MyFile)
	''' Dim BmS As BitmapSource = bm.ToBitmapSource
	''' </code>
	''' </example>
	''' <param name="bmSrc"></param>
	''' <returns></returns>
	''' <remarks>More: https://stackoverflow.com/questions/22499407/how-to-display-a-bitmap-in-a-wpf-image</remarks>
	Public Function BitmapToWpfBitmapSource(bmSrc As System.Drawing.Bitmap) As BitmapSource
		' Locked as 24bppRgb, GDI+ hands over the pixels in the Bgr24 layout of the target.
		Dim bmData As System.Drawing.Imaging.BitmapData = bmSrc.LockBits(New System.Drawing.Rectangle(0, 0, bmSrc.Width, bmSrc.Height), System.Drawing.Imaging.ImageLockMode.[ReadOnly], System.Drawing.Imaging.PixelFormat.Format24bppRgb)
		Dim ws As New WriteableBitmap(bmSrc.Width, bmSrc.Height, 96, 96, PixelFormats.Bgr24, Nothing)

		ws.Lock()

		' Buffer size is the target stride times height, e.g. 10 px wide Bgr24 is 30 bytes padded
		' to a stride of 32, so 320 bytes for 10 rows.
		ws.WritePixels(New Int32Rect(0, 0, bmSrc.Width, bmSrc.Height), bmData.Scan0, CInt(ws.BackBufferStride * ws.Height), bmData.Stride, 0, 0)

		ws.Unlock()

		' The source stays locked from LockBits until here and must not be used elsewhere
		' meanwhile.
		bmSrc.UnlockBits(bmData)
		Return ws
	End Function

	Public Function LoadImageWithoutLock(fi As FileInfo) As System.Windows.Media.Imaging.BitmapImage
		Dim image As New System.Windows.Media.Imaging.BitmapImage
		Dim imageStream As IO.FileStream = System.IO.File.OpenRead(fi.FullName)

		Try
			image.BeginInit()
			' OnLoad must be set before EndInit so the pixels are decoded into memory there; only then
			' can the stream be closed below without leaving the file locked or the image empty.
			image.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
			image.StreamSource = imageStream
			image.EndInit()
		Finally
			imageStream.Close()
			imageStream.Dispose()
		End Try
		Return image
	End Function

	Public Function BitmapToWpfBitmapSource(bmSrc As System.Drawing.Bitmap, Control As FrameworkElement) As BitmapSource
		' Always clones the source and dispatches at Normal priority.
		Return BitmapToWpfBitmapSource(bmSrc, True, Control, DispatcherPriority.Normal)
	End Function

	''' <summary>
	''' Get Integer from String (Visual Basic 6 legacy)
	''' </summary>
	''' <param name="S"></param>
	''' <returns>Integer of VB Val() function</returns>
	''' <remarks>Just take numbers and aggregate them to Integer, undefined for one integer breaks are returned as zero</remarks>
	Private Function MyVal(S As String) As Integer
		Dim ST As String = ""
		Dim i As Integer
		' Only single digit characters are kept, e.g. "a1b2c3" gives 123.
		For i = 0 To S.Length - 1
			If IsNumeric(S.Substring(i, 1)) Then
				ST = ST & S.Substring(i, 1)
			End If
		Next
		' No digits, or more than Integer can hold, gives 0.
		If Integer.TryParse(ST, i) Then
			MyVal = i
		Else
			MyVal = 0
		End If
	End Function

	''' <summary>
	''' Conversion from Bitmap to BitmapSource for WPF (Windows Presentations Foundation).
	''' </summary>
	''' <example>
	''' <code>
	''' Dim bm1 As Bitmap = New Bitmap(MyFile)
	''' Dim bm As Bitmap = Bitmap.FromFile(MyFile)
	''' Dim BmS As BitmapSource = bm.ToBitmapSource
	''' </code>
	''' </example>
	''' <param name="bm"></param>
	''' <returns></returns>
	<Obsolete("*Not obsolet. But check 32Bit BGR convention. I can be wrong. 11.4.2014. Detected for IconGen2 Button generator.")>
	Public Function BitmapToWpfBitmapSource2012(bm As System.Drawing.Bitmap, Control As DependencyObject, Priority As DispatcherPriority) As BitmapSource
		If bm Is Nothing Then Return Nothing
		' Off the control's thread, the call is re-run on its dispatcher with a clone of bm, so
		' that thread never shares the caller's GDI+ bitmap.
		If Control IsNot Nothing AndAlso Not Control.Dispatcher.CheckAccess() Then
			Dim Del As New BitmapToWpfBitmapSourceDelegate(AddressOf BitmapToWpfBitmapSource2012)
			Using bmClone As System.Drawing.Bitmap = bm.Clone
				Return Control.Dispatcher.Invoke(Del, Priority, bmClone, Control, Priority)
			End Using

		End If

		Dim ws As WriteableBitmap = Nothing

		If bm IsNot Nothing Then
			Dim CmRect As New Int32Rect(0, 0, bm.Width, bm.Height)
			Dim bp As Integer = CMon.TB.Imaging.BytesInPixelFormat(bm)
			Dim StrideToReverse = 0
			' Only 3 and 4 bytes per pixel produce a bitmap. Any other size leaves ws Nothing, and
			' Nothing is returned.
			Select Case bp
				Case 3
					If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Then
						ws = New WriteableBitmap(CmRect.Width, CmRect.Height, 96, 96, PixelFormats.Bgr24, Nothing)
					Else
						ws = New WriteableBitmap(CmRect.Width, CmRect.Height, 96, 96, PixelFormats.Bgr24, Nothing)
					End If
				Case 4
					If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Then
						ws = New WriteableBitmap(CmRect.Width, CmRect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
					ElseIf bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb Then
						'*It's ARGB from blackboard, but in pARGB again. (Double alpha premultiplied data).
						'*Kind of XOR operations during alpha mix operation.
						'In .NET: PixelFormat.Format32bppPArgb = 925707
						'In WPF: PixelFormats.Pbgra32 = "pbgra32"
						ws = New WriteableBitmap(CmRect.Width, CmRect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
					Else
						ws = New WriteableBitmap(CmRect.Width, CmRect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
					End If
			End Select
			If ws IsNot Nothing Then
				ws.Lock()

				'See http://stackoverflow.com/questions/20364457/how-to-display-32bpp-bitmap-into-wpf-image-control-and-in-that-order
				Dim Arr As Array = CMon.TB.Imaging.BitmapDataToArray(bm)

				If StrideToReverse > 0 Then
					Array.Reverse(Arr)
				End If
				If Arr IsNot Nothing Then ws.WritePixels(CmRect, Arr, ws.BackBufferStride, 0)

				ws.Unlock()
			End If
		End If
		FreezeAsync(ws)
		Return ws
	End Function

	Private Delegate Sub BitmapSourceDelegate(bmS As BitmapSource)
	Private Delegate Function BitmapToWpfBitmapSourceDelegate(bm As System.Drawing.Bitmap, Control As DependencyObject, Priority As DispatcherPriority) As BitmapSource
	Private Delegate Function CreateBitmapSourceFromBitmapDelegate(stream As IO.Stream) As BitmapSource


	''' <summary>
	''' Conversion from Bitmap to BitmapSource for WPF (Windows Presentations Foundation).
	''' </summary>
	''' <example>
	''' <code>
	''' Dim bm1 As Bitmap = New Bitmap(MyFile)
	''' Dim bm As Bitmap = Bitmap.FromFile(MyFile)
	''' Dim BmS As BitmapSource = bm.ToBitmapSource
	''' </code>
	''' </example>
	''' <param name="bmSrc"></param>
	''' <remarks>More here: http://stackoverflow.com/questions/22499407/how-to-display-a-bitmap-in-a-wpf-image</remarks>
	Public Function BitmapToWpfBitmapSource(bmSrc As System.Drawing.Bitmap, DoClone As Boolean, Control As DependencyObject, Priority As DispatcherPriority) As BitmapSource
		Dim bmsReturn As BitmapSource = Nothing
		Try

			If bmSrc Is Nothing Then
				BitmapToWpfBitmapSource = Nothing
				Exit Function
			End If
			If DoClone Then
				bmSrc = bmSrc.Clone
			End If
			Using memoryStream = New MemoryStream()
				bmSrc.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Bmp)
				memoryStream.Seek(0, SeekOrigin.Begin)
				' Dispatch the creationg
				If Control IsNot Nothing AndAlso Not Control.Dispatcher.CheckAccess Then
					Dim Del As New CreateBitmapSourceFromBitmapDelegate(AddressOf CreateBitmapSourceFromBitmap)

					Dim msCopy As MemoryStream = Nothing
					' The stream is copied so the UI thread decodes its own copy. An empty input
					' leaves msCopy Nothing, hence the check.
					CopyStream(memoryStream, msCopy)
					If msCopy IsNot Nothing Then msCopy.Seek(0, SeekOrigin.Begin)
					Try
						' Invoke blocks until the WriteableBitmap has been created on the thread
						' that owns Control, so the result belongs to that dispatcher.
						Dim Obj As Object = Control.Dispatcher.Invoke(Del, Priority, msCopy)
						msCopy.Dispose()
						msCopy = Nothing
						If TypeOf Obj Is BitmapSource Then
							bmsReturn = DirectCast(Obj, BitmapSource)
						End If
					Catch ex As Exception
						bmsReturn = Nothing
					End Try

				Else
					bmsReturn = CreateBitmapSourceFromBitmap(memoryStream)
				End If
				' Only cloned results are frozen. A frozen bitmap can be read from any thread but
				' no longer written.
				If DoClone Then FreezeAsync(bmsReturn)
			End Using
			If DoClone Then bmSrc.Dispose()
		Catch ase As Exception
		End Try

		BitmapToWpfBitmapSource = bmsReturn
	End Function

	''' <summary>
	''' Output is only created when it is Nothing and input has data. Input is rewound first. Output
	''' is left at its end, so the caller must seek before reading.
	''' </summary>
	Private Sub CopyStream(input As MemoryStream, ByRef output As MemoryStream)
		Dim buffer As Byte() = New Byte(32767) {}
		If input IsNot Nothing AndAlso input.Length > 0 Then
			If output Is Nothing Then
				output = New MemoryStream(CInt(input.Length))
			End If
			If input.Position > 0 Then
				input.Seek(0, SeekOrigin.Begin)
			End If
			While True
				Dim read As Integer = input.Read(buffer, 0, buffer.Length)
				If read <= 0 Then
					Return
				End If
				output.Write(buffer, 0, read)
			End While
		End If
	End Sub

	''' <summary>
	''' Freeze must run on the thread that owns bmS. Invoke is synchronous, so the caller waits
	''' until the freeze is done.
	''' </summary>
	Private Sub FreezeAsync(bmS As BitmapSource)
		If bmS IsNot Nothing Then
			If Not bmS.Dispatcher.CheckAccess Then
				Dim Del As New BitmapSourceDelegate(AddressOf FreezeAsync)
				bmS.Dispatcher.Invoke(Del, bmS)
			Else
				If bmS.IsFrozen = False Then bmS.Freeze()
			End If

		End If

	End Sub

	Private Function CreateBitmapSourceFromBitmap(stream As System.IO.Stream) As BitmapSource
		Try
			' Single requires exactly one frame. OnLoad decodes at once, so the caller may dispose
			' the stream afterwards. Any decode error returns Nothing.
			Dim bitmapFrame As BitmapFrame = New BmpBitmapDecoder(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames.[Single]()
			Return New WriteableBitmap(bitmapFrame)
		Catch ase As Exception
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Conversion from BitmapSource to Bitmap. Also known as CopyPixels.
	''' </summary>
	''' <param name="source"></param>
	''' <returns></returns>
	''' <example>
	''' <code>
	''' Dim BmS as BitmapSource = Nothing
	''' Dim bm As Bitmap = bms.ToBitmap
	''' </code>
	''' </example>
	''' <remarks>Source https://blogs.msdn.microsoft.com/csharpfaq/2008/12/06/convert-wpf-bitmapsource-to-bitmap/</remarks>
	Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Control As DependencyObject) As System.Drawing.Bitmap
		Return WpfBitmapSourceToBitmap(source, Control, DispatcherPriority.Normal)
	End Function
	''' <summary>
	''' A Nothing dispatcher, or a call already on its thread, converts on the calling thread.
	''' Otherwise the call is marshalled and blocks.
	''' </summary>
	Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Priority As DispatcherPriority, Disp As Dispatcher) As System.Drawing.Bitmap
		If source Is Nothing Then Return Nothing
		Dim bMs As System.Drawing.Bitmap = Nothing
		If Disp IsNot Nothing Then
			If Not Disp.CheckAccess() Then
				bMs = Disp.Invoke(DirectCast(AddressOf WpfBitmapSourceToBitmapLocalThread, Func(Of BitmapSource, System.Drawing.Bitmap)), Priority, source)
			Else
				bMs = WpfBitmapSourceToBitmapLocalThread(source)
			End If
		Else
			bMs = WpfBitmapSourceToBitmapLocalThread(source)
		End If
		Return bMs
	End Function
	Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Control As DependencyObject, Priority As DispatcherPriority) As System.Drawing.Bitmap
		If Control IsNot Nothing Then
			Return WpfBitmapSourceToBitmap(source, Priority, Control.Dispatcher)
		Else
			Return WpfBitmapSourceToBitmap(source, Priority, Nothing)
		End If
	End Function
	Private Function WpfBitmapSourceToBitmapLocalThread(source As BitmapSource) As System.Drawing.Bitmap
		Dim pf As System.Drawing.Imaging.PixelFormat
		Select Case source.Format
			Case PixelFormats.Bgr24
				pf = System.Drawing.Imaging.PixelFormat.Format24bppRgb
				Exit Select
			Case PixelFormats.Bgr32     ' This is weird
				pf = System.Drawing.Imaging.PixelFormat.Format32bppRgb
				Exit Select
			Case PixelFormats.Bgra32  ' This ARGB
				pf = System.Drawing.Imaging.PixelFormat.Format32bppArgb
				Exit Select
			Case PixelFormats.Pbgra32
				pf = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
				'Output is repaired For Systems.Drawings in BMP
				Exit Select
			Case PixelFormats.Bgr555
				pf = System.Drawing.Imaging.PixelFormat.Format16bppRgb555
				Exit Select
			Case PixelFormats.Bgr565
				pf = System.Drawing.Imaging.PixelFormat.Format16bppRgb565
				Exit Select
			Case PixelFormats.Rgb48
				pf = System.Drawing.Imaging.PixelFormat.Format48bppRgb
				Exit Select
			Case PixelFormats.Rgba64
				pf = System.Drawing.Imaging.PixelFormat.Format64bppArgb
				Exit Select
			Case Else
				' Any other format is converted to Bgra32 first.
				source = New FormatConvertedBitmap(source, PixelFormats.Bgra32, Nothing, 0)
				pf = System.Drawing.Imaging.PixelFormat.Format32bppArgb
		End Select
		Dim bmp As New System.Drawing.Bitmap(source.PixelWidth, source.PixelHeight, pf)
		Dim data As System.Drawing.Imaging.BitmapData = bmp.LockBits(New System.Drawing.Rectangle(System.Drawing.Point.Empty, bmp.Size), System.Drawing.Imaging.ImageLockMode.WriteOnly, pf)
		' Int32Rect.Empty copies the whole image. Size is Height * Stride, and GDI+ pads rows to 4
		' bytes, e.g. 101 px Bgr24 is 303 bytes, stride 304.
		source.CopyPixels(Int32Rect.Empty, data.Scan0, data.Height * data.Stride, data.Stride)
		bmp.UnlockBits(data)
		Return bmp
	End Function

End Module
End Namespace
