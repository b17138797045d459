''' <summary>
''' Typed list of WebResLog entries that adds nothing beyond List behaviour.
''' </summary>
Public Class WebResLogList
    Inherits List(Of WebResLog)

End Class
