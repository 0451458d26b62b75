Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the program's message boxes, and clicks Cancel in its progress dialog when asked,
''' from a WinForms timer that runs inside the program's own modal loops.
''' </summary>
Friend NotInheritable Class Answerer
    Implements IDisposable

    ''' <summary>
    ''' A WinForms timer ticks on the UI thread through whatever message loop is running, including
    ''' the loops of modal dialogs.
    ''' </summary>
    Private ReadOnly m_timer As New Timer With {.Interval = 20}
    ''' <summary>
    ''' A form can still be open on the next tick; Add returning False keeps it from being answered
    ''' or counted twice.
    ''' </summary>
    Private ReadOnly m_answered As New HashSet(Of Form)
    Public Answer As Func(Of String, DialogResult)
    Public ReadOnly Messages As New List(Of String)
    Public CancelProgress As Boolean
    Public ProgressDialogsSeen As Integer

    Public Sub New(ByVal answer As Func(Of String, DialogResult))
        Me.Answer = answer
        AddHandler m_timer.Tick, AddressOf OnTick
        m_timer.Start()
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        ' A snapshot, because answering or cancelling closes forms and would change OpenForms
        ' during enumeration.
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.GetType().Name = "MessageBoxForm" AndAlso m_answered.Add(form) Then
                Dim text As String = CStr(Reflect.GetField(form, "msgbox_text"))
                Messages.Add(text)
                ' Setting DialogResult on a modal form closes it, and the message box returns this
                ' value.
                form.DialogResult = Answer(text)
            ElseIf form.GetType().Name = "ProgressDialog" AndAlso m_answered.Add(form) Then
                ProgressDialogsSeen += 1
                If CancelProgress Then
                    ' Reset so that only one progress dialog is cancelled; later ones run to
                    ' completion.
                    CancelProgress = False
                    form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Cancel").PerformClick()
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class

Friend Module Reflect
    Public Const [Private] As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Function GetField(ByVal target As Object, ByVal name As String) As Object
        ' Throws if the type has no non-public instance field of that name, since GetField then
        ' returns Nothing.
        Return target.GetType().GetField(name, [Private]).GetValue(target)
    End Function

    ''' <summary>
    ''' A Friend WithEvents control of the form.
    ''' </summary>
    Public Function Control(Of T)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.GetType().GetProperty(name, [Private]).GetValue(form), T)
    End Function
End Module

''' <summary>
''' The page in the scanner's feeder: the RGB image that DPORT487_PAGE names, taken as scanned at
''' 600 dpi.
''' </summary>
Friend Module Page
    Public Const Width As Integer = 10, Height As Integer = 6
    ''' <summary>
    ''' Set when Page is first used; each test's constructor calls Page.Remove, so the variable is
    ''' set before any form loads the driver.
    ''' </summary>
    Public ReadOnly Path As String = InitPath()

    Private Function InitPath() As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "dport487-vbtest-page.ppm")
        Environment.SetEnvironmentVariable("DPORT487_PAGE", file)
        Return file
    End Function

    Public Function Pixel(ByVal x As Integer, ByVal y As Integer) As Byte()
        ' Each channel stays within a byte over the page: at x = 9, y = 5 the pixel is 225, 250,
        ' 40.
        Return New Byte() {CByte(x * 25), CByte(y * 50), CByte(255 - x * 20 - y * 7)}
    End Function

    Public Sub Insert()
        Dim pixels As New List(Of Byte)
        For y As Integer = 0 To Height - 1
            For x As Integer = 0 To Width - 1
                pixels.AddRange(Pixel(x, y))
            Next
        Next
        ' A binary PPM: the P6 header with width, height and maximum 255, then RGB triples row by
        ' row from the top.
        File.WriteAllBytes(Path, Text.Encoding.ASCII.GetBytes("P6" & vbLf & Width & " " & Height & vbLf & "255" & vbLf).Concat(pixels).ToArray())
    End Sub

    Public Sub Remove()
        File.Delete(Path)
    End Sub
End Module

''' <summary>
''' Checks a written BMP against the page scanned at 300 dpi (every 2nd pixel) in a mode.
''' </summary>
Friend Module Bmp
    Public Sub AssertScanOfPage(ByVal file As String, ByVal mode As String)
        ' At 300 dpi the 10 by 6 page becomes 5 by 3, sampled at even coordinates.
        Dim width As Integer = Page.Width \ 2, height As Integer = Page.Height \ 2
        Dim bits As Integer = If(mode = "B&W", 1, If(mode = "Gray", 8, 24))
        ' Rows are padded to 4 bytes: 24-bit gives 15 bytes padded to 16, gray 5 padded to 8, B&W
        ' 1 padded to 4.
        Dim rowBytes As Integer = (width * bits + 7) \ 8, paddedRowBytes As Integer = ((rowBytes + 3) \ 4) * 4
        Dim table As New List(Of Byte)
        If bits = 1 Then table.AddRange(New Byte() {0, 0, 0, 0, 255, 255, 255, 0})
        If bits = 8 Then
            For i As Integer = 0 To 255
                table.AddRange(New Byte() {CByte(i), CByte(i), CByte(i), 0})
            Next
        End If
        ' Pixels start after the 54 bytes of headers plus the color table: 54 for color, 62 for
        ' B&W, 1078 for gray.
        Dim offset As Integer = 54 + table.Count, imageSize As Integer = paddedRowBytes * height

        Dim header As New MemoryStream()
        Dim writer As New BinaryWriter(header)
        writer.Write(CUShort(&H4D42)) : writer.Write(offset + imageSize) : writer.Write(0) : writer.Write(offset)
        ' The negative height makes the rows top-down, so page row y is file row y.
        writer.Write(40) : writer.Write(width) : writer.Write(-height) : writer.Write(CUShort(1)) : writer.Write(CUShort(bits))
        writer.Write(0) : writer.Write(imageSize) : writer.Write(0) : writer.Write(0) : writer.Write(0) : writer.Write(0)

        Dim actual As Byte() = IO.File.ReadAllBytes(file)
        Assert.Equal(offset + imageSize, actual.Length)
        Assert.Equal(header.ToArray().Concat(table), actual.Take(offset))
        For y As Integer = 0 To height - 1
            Dim row(rowBytes - 1) As Byte
            For x As Integer = 0 To width - 1
                Dim rgb As Byte() = Page.Pixel(x * 2, y * 2)
                ' Weighted gray rounded by adding 500 before dividing: pixel (0, 0) is 0, 0, 255,
                ' giving (29070 + 500) \ 1000 = 29.
                Dim gray As Integer = (299 * CInt(rgb(0)) + 587 * CInt(rgb(1)) + 114 * CInt(rgb(2)) + 500) \ 1000
                ' One bit per pixel, most significant bit first; a gray of 128 or more sets the
                ' bit.
                If bits = 1 AndAlso gray >= 128 Then row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x Mod 8))
                If bits = 8 Then row(x) = CByte(gray)
                ' 24-bit pixels are stored blue first.
                If bits = 24 Then Array.Copy(New Byte() {rgb(2), rgb(1), rgb(0)}, 0, row, x * 3, 3)
            Next
            ' Only the unpadded bytes of each row are compared, so padding contents go unchecked.
            Assert.Equal(row, actual.Skip(offset + y * paddedRowBytes).Take(rowBytes))
        Next
    End Sub
End Module
