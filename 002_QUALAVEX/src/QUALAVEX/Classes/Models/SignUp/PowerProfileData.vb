' Two string properties with no behaviour; both are Nothing until assigned.
Namespace QUALAVEX.Classes.Models.SignUp
Public Class PowerProfileData
    Public Property PowerProfiles As String
    Public Property CurrentPowerPlan As String
End Class
End Namespace
