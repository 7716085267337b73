Namespace Licensing
    ''' <summary>
    ''' What GetTrialInformation returns; Program reads it before and after AcquireTrialUse.
    ''' </summary>
    Public Class TrialInfo
        Public Property UsesRemaining As Integer
    End Class
End Namespace
