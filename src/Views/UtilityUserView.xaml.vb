''' <summary>
''' The User screen (ViewName "UtilityUser").
''' </summary>
Class UtilityUserView
End Class
