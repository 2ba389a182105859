Namespace UserSecurity

    ''' <summary>
    ''' The signed-in user, kept in Session("CurrentUser").
    ''' </summary>
    Public Class PRIVERIOUser
        Public Property IsSingleParticipantUser As Boolean
    End Class

End Namespace
