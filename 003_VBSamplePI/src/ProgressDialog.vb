''' <summary>
''' Wraps a progress bar's value as an unsigned percent and records a Cancel click in a flag that
''' callers poll through Canceled.
''' </summary>
Public Class ProgressDialog

    Public Property Percent() As UInt32
        Get
            Percent = Convert.ToUInt32(progressBar.Value)
        End Get
        Set(ByVal value As UInt32)
            ' The bar throws for values outside its Minimum to Maximum range.
            progressBar.Value = Convert.ToInt32(value)
        End Set
    End Property

    Public ReadOnly Property Canceled() As Boolean
        Get
            Canceled = m_cancelButtonPressed
        End Get
    End Property

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        m_cancelButtonPressed = True
    End Sub

    Private m_cancelButtonPressed As Boolean = False
End Class
