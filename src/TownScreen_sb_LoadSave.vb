' Holds the save/load screen, and WithEvents attaches its handlers on assignment.
Partial Public Class TownScreen
    Private WithEvents fSaveLoad As SaveLoadScreen
End Class
