''' <summary>
''' Holds display values for a progress view: three label texts, the minimum, maximum and current
''' value of a progress bar, enabled flags for the cancel, pause and resume commands, and a
''' percent-complete figure. Each property stores and returns its own field with no checks or side
''' effects, so the object carries a snapshot of what the view should show. Nothing here computes
''' percentComplete or keeps progressBarValue between progressBarMin and progressBarMax, so whoever
''' sets them must keep them consistent.
''' </summary>
Public Class CUIState

    ''' <summary>
    ''' Label texts are Nothing, not empty strings, until set.
    ''' </summary>
    Private m_lblCampaignValue As String
    Private m_lblProgressValue As String
    Private m_lblEmailingValue As String
    ''' <summary>
    ''' Numeric fields start at 0 until set, so min, max and value are all 0 on a new instance.
    ''' </summary>
    Private m_progressBarMin As Integer
    Private m_progressBarMax As Integer
    Private m_progressBarValue As Integer
    ''' <summary>
    ''' The three command flags are independent; no rule here stops pause and resume from both being
    ''' enabled.
    ''' </summary>
    Private m_cmdCancelEnabled As Boolean
    Private m_cmdPauseEnabled As Boolean
    Private m_cmdResumeEnabled As Boolean
    ''' <summary>
    ''' Stored as given, with no limit to the 0 to 100 range.
    ''' </summary>
    Private m_percentComplete As Integer


    Property lblCampaignValue As String
        Get
            lblCampaignValue = m_lblCampaignValue
        End Get
        Set(value As String)
            m_lblCampaignValue = value
        End Set
    End Property

    Property lblProgressValue As String
        Get
            lblProgressValue = m_lblProgressValue
        End Get
        Set(value As String)
            m_lblProgressValue = value
        End Set
    End Property

    Property lblEmailingValue As String
        Get
            lblEmailingValue = m_lblEmailingValue
        End Get
        Set(value As String)
            m_lblEmailingValue = value
        End Set
    End Property

    Property progressBarMin As Integer
        Get
            progressBarMin = m_progressBarMin
        End Get
        Set(value As Integer)
            m_progressBarMin = value
        End Set
    End Property

    Property progressBarMax As Integer
        Get
            progressBarMax = m_progressBarMax
        End Get
        Set(value As Integer)
            m_progressBarMax = value
        End Set
    End Property

    Property progressBarValue As Integer
        Get
            progressBarValue = m_progressBarValue
        End Get
        Set(value As Integer)
            m_progressBarValue = value
        End Set
    End Property

    Property cmdCancelEnabled As Boolean
        Get
            cmdCancelEnabled = m_cmdCancelEnabled
        End Get
        Set(value As Boolean)
            m_cmdCancelEnabled = value
        End Set
    End Property

    Property cmdPauseEnabled As Boolean
        Get
            cmdPauseEnabled = m_cmdPauseEnabled
        End Get
        Set(value As Boolean)
            m_cmdPauseEnabled = value
        End Set
    End Property

    Property cmdResumeEnabled As Boolean
        Get
            cmdResumeEnabled = m_cmdResumeEnabled
        End Get
        Set(value As Boolean)
            m_cmdResumeEnabled = value
        End Set
    End Property


    Property percentComplete As Integer
        Get
            percentComplete = m_percentComplete
        End Get
        Set(value As Integer)
            m_percentComplete = value
        End Set
    End Property
End Class
