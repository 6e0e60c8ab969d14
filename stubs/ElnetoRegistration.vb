' Stand-in for the maker's licensing library ElnetoRegistration. No activation exists here, so the
' module always runs in trial mode: a stored count of trial sends against a fixed trial size.
Namespace ElnetoRegistration

    Public Class CTrialException
        Inherits Exception

        Public Sub New()
            MyBase.New("The trial is over.")
        End Sub
    End Class

    Public Class CActivation
        Private Const TrialSize As Integer = 100
        Private ReadOnly m_section As String

        Public Sub New(ByVal section As String, ByVal addInId As Integer)
            m_section = section
        End Sub

        Public Function IsInTrialMode() As Boolean
            Return True
        End Function

        Private Function TrialCount() As Integer
            Return CInt(GetSetting("ElnetoSoftware", "Registration", m_section & "TrialCount", "0"))
        End Function

        ''' <summary>What is left of the trial; 0 when it is done.</summary>
        Public Function IsTrialCountDone(ByVal friendlyName As String, ByVal section As String, ByVal addInId As Integer) As Integer
            Return Math.Max(0, TrialSize - TrialCount())
        End Function

        Public Sub IncrementTrialCount(ByVal friendlyName As String, ByVal section As String, ByVal addInId As Integer)
            Dim count As Integer = TrialCount()
            If count >= TrialSize Then Throw New CTrialException()
            SaveSetting("ElnetoSoftware", "Registration", m_section & "TrialCount", CStr(count + 1))
        End Sub
    End Class
End Namespace
