Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' The jobs of a sample program, driven through the form's own handlers with the DPORT487
''' stand-in.
''' </summary>
Public MustInherit Class ProgramTests(Of TForm As {Form, New})
    Implements IDisposable

    ''' <summary>
    ''' Exact texts of the two prompts that the answer functions match on, line break included; a
    ''' prompt differing by any character gets the default answer.
    ''' </summary>
    Private Const NotCalibrated As String = "The scanner is not calibrated." & vbCrLf & "Do you want to calibrate now?"
    Private Const InsertItem As String = "Please insert the item to be scanned and press OK." & vbCrLf & "Press Cancel to skip the scan."

    Protected MustOverride ReadOnly Property OutFilename As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an empty feeder and no
    ''' output file.
    ''' </summary>
    Protected Sub New()
        Page.Remove()
        File.Delete(OutFilename)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Page.Remove()
    End Sub

    Protected Shared Function Combo(ByVal form As Form, ByVal name As String) As ComboBox
        Return Reflect.Control(Of ComboBox)(form, name)
    End Function

    ''' <summary>
    ''' Clicks Scan. Its last step, the shell's open of the BMP, fails under Mono by Mono's own
    ''' defect; the file is complete before it.
    ''' </summary>
    Protected Shared Sub Scan(ByVal form As Form)
        Try
            ' Any exception the handler throws arrives wrapped in a TargetInvocationException;
            ' only a wrapped Win32Exception is swallowed, so every other failure still fails the
            ' test.
            GetType(TForm).GetMethod("OnScanButtonClicked", Reflect.Private).Invoke(form, New Object() {form, EventArgs.Empty})
        Catch e As TargetInvocationException When TypeOf e.InnerException Is Win32Exception
        End Try
    End Sub

    ''' <summary>
    ''' Declines the calibration prompt and answers OK to every other message, the paper prompt
    ''' included.
    ''' </summary>
    Protected Shared Function NoCalibration(ByVal text As String) As DialogResult
        Return If(text = NotCalibrated, DialogResult.No, DialogResult.OK)
    End Function

    <Fact>
    Public Sub StartFillsTheListsAndASecondFormShowsTheDriversError()
        ' The answerer is declared first, so its timer is running before the form starts and it is
        ' disposed after the form.
        Using answerer As New Answerer(AddressOf NoCalibration), form As New TForm()
            Assert.Equal(New Object() {"B&W", "Gray", "Color"}, Combo(form, "scanModeComboBox").Items.Cast(Of Object)())
            Assert.Equal("Gray", Combo(form, "scanModeComboBox").SelectedItem)
            Assert.Equal(New Object() {150, 300, 600}, Combo(form, "resolutionComboBox").Items.Cast(Of Object)())
            Assert.Equal(300, Combo(form, "resolutionComboBox").SelectedItem)
            Assert.Empty(answerer.Messages)

            ' Opened while the first form still holds the interface, so its start fails and its
            ' lists stay empty.
            Using second As New TForm()
                Assert.Empty(Combo(second, "scanModeComboBox").Items)
                Assert.Empty(Combo(second, "resolutionComboBox").Items)
                ReleaseFailedStart(second)
            End Using
            Assert.Equal(New String() {"The interface has already been opened by this application."}, answerer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub CancelInTheProgressDialogStopsCalibrationAndYesCalibratesBeforeTheScan()
        Page.Insert()
        ' Accepts calibration, but the first progress dialog is cancelled, so the first Scan ends
        ' after two messages and writes nothing.
        Using answerer As New Answerer(Function(text) If(text = NotCalibrated, DialogResult.Yes, DialogResult.OK)), form As New TForm()
            answerer.CancelProgress = True
            Scan(form)
            Assert.Equal(New String() {NotCalibrated, "The user cancelled the current operation."}, answerer.Messages)
            Assert.False(File.Exists(OutFilename))

            answerer.Messages.Clear()
            Scan(form)
            Assert.Equal(New String() {NotCalibrated, "Calibration was successful."}, answerer.Messages)
            ' The count is not reset between scans: one dialog from the cancelled calibration and
            ' one from the completed one.
            Assert.Equal(2, answerer.ProgressDialogsSeen)
            Assert.True(File.Exists(OutFilename))

            answerer.Messages.Clear()
            Scan(form)
            ' The third scan shows no prompt at all, so the calibration from the second scan still
            ' holds.
            Assert.Empty(answerer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ThePaperPromptRepeatsUntilPaperIsInAndCancelSkipsTheScan()
        ' The answer inserts the page only on the second paper prompt, so the first OK finds the
        ' feeder empty and the prompt is shown again.
        Dim prompts As Integer = 0
        Using answerer As New Answerer(
            Function(text)
                If text <> InsertItem Then Return NoCalibration(text)
                prompts += 1
                If prompts = 2 Then Page.Insert()
                Return DialogResult.OK
            End Function), form As New TForm()
            Scan(form)
            Assert.Equal(2, prompts)
            Assert.True(File.Exists(OutFilename))

            File.Delete(OutFilename)
            Page.Remove()
            ' Answer is read on every timer tick, so replacing it here changes how the next Scan's
            ' prompts are answered.
            answerer.Answer = Function(text) If(text = InsertItem, DialogResult.Cancel, NoCalibration(text))
            answerer.Messages.Clear()
            Scan(form)
            Assert.Equal(InsertItem, answerer.Messages.Last())
            Assert.False(File.Exists(OutFilename))
            Assert.True(Reflect.Control(Of Button)(form, "scanButton").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EachModeWritesTheScannedPageAsABmp()
        Page.Insert()
        Using answerer As New Answerer(AddressOf NoCalibration), form As New TForm()
            ' Ends on the scanner's own current mode, which the other tests find at start.
            For Each mode As String In {"B&W", "Color", "Gray"}
                Combo(form, "scanModeComboBox").SelectedItem = mode
                Scan(form)
                Bmp.AssertScanOfPage(OutFilename, mode)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheFormClosesTheInterface()
        Using answerer As New Answerer(AddressOf NoCalibration)
            ' Not in a Using block: closing a form shown with Show disposes it, which the next
            ' line checks.
            Dim form As New TForm()
            form.Show()
            form.Close()
            Assert.True(form.IsDisposed)
            AssertLibraryFreed()
            Using [next] As New TForm()
                ' The new form gets the full mode list only if the closed form released the
                ' interface.
                Assert.Equal(3, Combo([next], "scanModeComboBox").Items.Count)
            End Using
            Assert.Empty(answerer.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' No-op in this class; VBSampleTests overrides it to free what a failed start left loaded.
    ''' </summary>
    Protected Overridable Sub ReleaseFailedStart(ByVal form As Form)
    End Sub

    Protected Overridable Sub AssertLibraryFreed()
    End Sub
End Class

Public Class VBSamplePITests
    Inherits ProgramTests(Of VBSamplePI.VBSamplePI)

    Protected Overrides ReadOnly Property OutFilename As String
        Get
            Return "VBSamplePI.bmp"
        End Get
    End Property
End Class

Public Class VBSampleTests
    Inherits ProgramTests(Of VBSample.VBSample)

    Protected Overrides ReadOnly Property OutFilename As String
        Get
            Return "VBSample.bmp"
        End Get
    End Property

    ''' <summary>
    ''' A form whose open failed keeps its SIScanner, and so the driver library, loaded; the test
    ''' frees it so that later tests load the driver afresh.
    ''' </summary>
    Protected Overrides Sub ReleaseFailedStart(ByVal form As Form)
        CType(Reflect.GetField(form, "m_scanner"), IDisposable).Dispose()
    End Sub

    Protected Overrides Sub AssertLibraryFreed()
        ' On Linux, /proc/self/maps lists the files mapped into the process, so the driver's path
        ' is absent once the library is unloaded.
        Assert.DoesNotContain("/DPORT487.dll", File.ReadAllText("/proc/self/maps"))
    End Sub

    <Fact>
    Public Sub ADriverThatCannotBeLoadedShowsTheApplicationExceptionsMessageAndScanDoesNothing()
        ' Takes the first folder on LD_LIBRARY_PATH that holds the driver; First throws if none
        ' does, before anything is moved.
        Dim driver As String = Environment.GetEnvironmentVariable("LD_LIBRARY_PATH").Split(":"c) _
            .Select(Function(folder) IO.Path.Combine(folder, "DPORT487.dll")).First(AddressOf File.Exists)
        ' Renamed rather than deleted and moved back in Finally, so the driver is restored even
        ' when an assertion fails.
        File.Move(driver, driver & ".away")
        Try
            Using answerer As New Answerer(AddressOf NoCalibration), form As New VBSample.VBSample()
                Assert.Equal(New String() {"Unable to load the scanner library DPORT487.dll."}, answerer.Messages)
                Assert.Empty(Combo(form, "scanModeComboBox").Items)
                Scan(form)
                ' Scan adds no message of its own when the library never loaded.
                Assert.Single(answerer.Messages)
            End Using
        Finally
            File.Move(driver & ".away", driver)
        End Try
    End Sub
End Class
