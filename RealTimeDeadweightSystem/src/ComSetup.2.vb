''' <summary>
''' Controls and layout for ComSetup are defined in its designer partial.
''' </summary>
Partial Public Class ComSetup

End Class
