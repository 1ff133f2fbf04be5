Imports CMon.TB.Imaging
Imports CMon.TB.Math

' Loads an image, turns it grey, halves it and saves it as a JPEG:
' Example.exe <input image> <output.jpg>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: CMonTB.Example.exe <input image> <output.jpg>")
            Return 1
        End If
        Dim bm As Bitmap = modImaging.LoadBitmapWithoutLock(args(0), True)
        If bm Is Nothing Then
            Console.WriteLine("cannot load " & args(0))
            Return 1
        End If
        Dim grey As Bitmap = modImaging.GrayScaleImage(bm)
        Dim half As Bitmap = modImaging.CreateReScaledImage(grey, 50)
        modImaging.SaveJpg(args(1), half, 90)
        Console.WriteLine(String.Format("{0}: {1}x{2}, {3}", args(1), half.Width, half.Height, modMath.BytesToKbMbGb(New IO.FileInfo(args(1)).Length)))
        Return 0
    End Function
End Module
