' Builds a ribbon page whose groups, buttons and separators are added by group name, with an
' unnamed "Root" group created first as the fallback target. Callers add groups, then items by
' group name. Once FillingCompleted is set, all three add methods do nothing. DeleteEmptyGroups
' removes groups without item links, Root included, and IsEmpty reports whether anything was
' added.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon

Public Class AsRibbon
    Inherits RibbonPage

    Public Property FillingCompleted As Boolean = False

    Public Sub New()
        MyBase.New
        ' Root becomes Groups(0), which AddFunction and AddSeparator use for an empty group name.
        Dim page As RibbonPageGroup = New RibbonPageGroup()
        page.Name = "Root"
        page.Caption = ""
        MyBase.Groups.Add(page)
    End Sub

    Public Overloads Sub AddGroup(ByVal sName As String, ByVal sCaption As String, Optional ByVal sSmallImage As String = "")
        If FillingCompleted Then Return

        ' A duplicate name is ignored, so the first caption and image for a name stay.
        For Each oGroup As RibbonPageGroup In MyBase.Groups
            If oGroup.Name = sName Then
                Return
            End If
        Next

        Dim rpGroup As RibbonPageGroup = New RibbonPageGroup
        rpGroup.Name = sName
        rpGroup.Caption = sCaption
        If Not String.IsNullOrWhiteSpace(sSmallImage) Then
            Dim imSource As System.Windows.Media.ImageSource = Settings.GetImage(sSmallImage, False, "")
            If imSource IsNot Nothing Then
                rpGroup.Glyph = imSource
            End If
        End If

        MyBase.Groups.Add(rpGroup)
    End Sub

    Public Overloads Sub DeleteEmptyGroups()
        ' Walks backwards so that removing a group does not shift indexes not yet visited.
        For iGroup As Integer = Groups.Count - 1 To 0 Step -1
            Dim rpGroup As RibbonPageGroup = Groups(iGroup)
            If rpGroup.ItemLinks.Count = 0 Then
                Groups.Remove(rpGroup)
            End If
        Next
    End Sub

    Public Overloads Sub AddFunction(ByVal sGroup As String, ByVal btnLink As BarButtonItemLink)
        If FillingCompleted Then Return

        Dim rpGroup As RibbonPageGroup = Nothing
        If sGroup = "" Then
            rpGroup = Groups(0)
        Else
            For Each rpGroupItem As RibbonPageGroup In MyBase.Groups
                If rpGroupItem.Name = sGroup Then
                    rpGroup = rpGroupItem
                    Exit For
                End If
            Next
        End If
        ' An unknown group name falls back to the first group, normally Root, rather than failing.
        If rpGroup Is Nothing Then
            rpGroup = Groups(0)
        End If

        rpGroup.ItemLinks.Add(btnLink)
    End Sub

    Public Overloads Sub AddSeparator(ByVal sGroup As String)
        If FillingCompleted Then Return

        Dim rpGroup As RibbonPageGroup = Nothing
        If sGroup = "" Then
            rpGroup = Groups(0)
        Else
            For Each rpGroupItem As RibbonPageGroup In MyBase.Groups
                If rpGroupItem.Name = sGroup Then
                    rpGroup = rpGroupItem
                    Exit For
                End If
            Next
        End If
        If rpGroup Is Nothing Then
            rpGroup = Groups(0)
        End If

        rpGroup.ItemLinks.Add(New BarItemLinkSeparator)
    End Sub

    Public Function IsEmpty() As Boolean
        ' True with no groups, or with one group that has no links, e.g. a new page holding only
        ' an empty Root.
        Return Groups.Count = 0 OrElse (Groups.Count = 1 AndAlso Groups(0).ItemLinks.Count = 0)
    End Function

End Class
