Namespace Data
''' <summary>
''' Declares a public class in the Data namespace with no members or behavior.
''' </summary>
Public Class Bin


End Class
End Namespace
