' Holds the FlashHintView code-behind class, which adds no members.
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Docking.Platform
Imports System.Windows.Media.Effects

Public NotInheritable Class FlashHintView

End Class
