' The settings window OpenSettings opens. Its file is not in the repository; only what the part calls
' (New, Show) is here: an empty window.
Public Class Main
    Inherits Form
End Class
