''' <summary>
''' Declares the public class dlgProgress, with an empty body and no members.
''' </summary>
Public Class dlgProgress

End Class
