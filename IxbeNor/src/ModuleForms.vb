''' <summary>
''' The modules SplashScreen opens for application types 0, 3, 5, 6 and 7, and the viewer
''' Report_Schedule keeps a field of: the first commit gives them no more than their names.
''' </summary>
Public Class Report_Builder
    Inherits Form
    Public Sub New()
        Text = "Report Builder"
    End Sub
End Class

Public Class Restore_DataBase
    Inherits Form
    Public Sub New()
        Text = "Restore DataBase"
    End Sub
End Class

Public Class ActuateControl_Norsabex_AC002_1076
    Inherits Form
    Public Sub New()
        Text = "Actuate Control AC002 1076"
    End Sub
End Class

Public Class ActuateControl_Norsabex_AC002_1080
    Inherits Form
    Public Sub New()
        Text = "Actuate Control AC002 1080"
    End Sub
End Class

Public Class frmRecipeDataProcessing
    Inherits Form
    Public Sub New()
        Text = "Recipe Data Processing"
    End Sub
End Class

Public Class Report_Viewer
    Inherits Form
    Public Sub New()
        Text = "Report Viewer"
    End Sub
End Class
