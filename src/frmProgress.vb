Public Class Progress
End Class
Public Class ProgressBarControl
    Private m_statusForm As Progress
    Private m_ValuePercent As Integer
    Private m_Closed As Boolean
    Public Property ValuePercent() As Integer
        Get
            Return m_ValuePercent
        End Get
        Set(value As Integer)
            m_ValuePercent = value
            If m_statusForm IsNot Nothing AndAlso m_statusForm.IsHandleCreated Then
                ' Runs on the form's thread and waits; until its window exists, only the value is
                ' kept, and Load shows it.
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetProgressValuePercent))
            End If
        End Set
    End Property

    Public Sub Close()
        m_Closed = True
        If m_statusForm IsNot Nothing AndAlso m_statusForm.IsHandleCreated Then
            m_statusForm.Invoke(New MethodInvoker(AddressOf ProgressClose))
        End If
    End Sub
    Public Sub Show()
        Dim thread As Threading.Thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Run))
        thread.Start()
    End Sub

    Private Sub Run()
        m_statusForm = New Progress()
        ' Load shows the percent kept so far, and carries out a Close that came before the window
        ' existed.
        AddHandler m_statusForm.Load, AddressOf SetProgressValuePercent
        AddHandler m_statusForm.Load, Sub() If m_Closed Then ProgressClose()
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
