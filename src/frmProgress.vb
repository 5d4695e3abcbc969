Public Class Progress
End Class
Public Class ProgressBarControl
    Private m_statusForm As Progress
    Private m_ValuePercent As Integer
    Public Property ValuePercent() As Integer
        Get
            Return m_ValuePercent
        End Get
        Set(value As Integer)
            m_ValuePercent = value
            If m_statusForm IsNot Nothing Then
                ' Runs on the form's thread and waits; before the form exists, only the value is
                ' kept.
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetProgressValuePercent))
            End If
        End Set
    End Property

    Public Sub Close()
        If m_statusForm IsNot Nothing Then
            m_statusForm.Invoke(New MethodInvoker(AddressOf ProgressClose))
        End If
    End Sub
    Public Sub Show()
        Dim thread As Threading.Thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Run))
        thread.Start()
    End Sub

    Private Sub Run()
        m_statusForm = New Progress()
        ' Blocks this thread until Close is called.
        m_statusForm.ShowDialog()
        m_statusForm.lblPer.Text = 0 & "%"
        m_statusForm.Dispose()
    End Sub
    Private Sub SetProgressValuePercent()
        ' Bar range is the default 0 to 100; other values throw.
        m_statusForm.ProgressBar.Value = m_ValuePercent
        m_statusForm.lblPer.Text = m_ValuePercent & "%"
    End Sub
    Private Sub ProgressClose()
        m_statusForm.Close()
    End Sub
End Class
