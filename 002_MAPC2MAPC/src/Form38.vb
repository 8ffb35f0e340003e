''' <summary>
''' Progress window shown modeless during batch runs; callers set Label1 and ProgressBar1.
''' </summary>
Public Class Form38

End Class
