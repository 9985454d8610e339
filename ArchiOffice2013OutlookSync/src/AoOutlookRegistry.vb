''' <summary>
''' Base of clsAOGeneral and so of every helper class; the registry key settings themselves live in
''' clsAOGeneral (KeyBaseValue, AoVersion), and nothing else is called on this class.
''' </summary>
Public MustInherit Class AoOutlookRegistry
End Class
