' Empty class whose only member is a constructor that does nothing.
Option Explicit On
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace PhotoRT
Public Class DiscoverVariables

    Sub New()

    End Sub

End Class
End Namespace
