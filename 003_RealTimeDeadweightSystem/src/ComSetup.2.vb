''' <summary>
''' Controls and layout for ComSetup are defined in its designer partial.
''' </summary>
Public Class ComSetup

End Class
