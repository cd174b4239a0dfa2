Imports System.ComponentModel

''' <summary>
''' One entry of the history panel: a document, directory item or notification the user met.
''' </summary>
Public Class HistoryItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Doc and Directories are written by the document and directory windows and read back as
    ''' Document by HistoryItemClick, so they share its value.
    ''' </summary>
    Public Enum ItemCategory
        Document = 0
        Doc = Document
        Directories = Document
        Notification = 1
        Information = 2
        service = 3
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(Category As ItemCategory)
        Me.Category = Category
        Id = ""
        Description = ""
        Details = ""
        Time = DateTime.Now
        IsNewItem = True
    End Sub

    Public ReadOnly Property Category As ItemCategory
    Public Property Type As Integer
    Public Property Id As String
    Public Property Description As String
    Public Property Details As String
    Public Property Icon As String
    Public Property Time As DateTime

    ''' <summary>
    ''' The text the panel shows for the entry.
    ''' </summary>
    Public ReadOnly Property Title As String
        Get
            Return Description
        End Get
    End Property

    Private mIsNewItem As Boolean
    Public Property IsNewItem As Boolean
        Get
            Return mIsNewItem
        End Get
        Set(value As Boolean)
            mIsNewItem = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsNewItem)))
        End Set
    End Property
End Class

''' <summary>
''' A category the history panel can filter on, with its toolbar icon and caption.
''' </summary>
Public Class HistoryCategory
    Public Property ID As HistoryItem.ItemCategory
    Public Property Icon As String
    Public Property ActionName As String
    Public Property Caption As String
End Class

''' <summary>
''' Holds the history entries, newest first. An entry of the same category, type and id as one
''' already listed replaces it.
''' </summary>
Public Class HistoryController
    Implements INotifyPropertyChanged

    Public Const MaxItems As Integer = 100

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ItemsChanged()

    Public ReadOnly Property ItemsList As New List(Of HistoryItem)

    Private mNewItemsMode As Boolean
    ''' <summary>
    ''' True while entries added since the panel was last shown are unseen.
    ''' </summary>
    Public Property NewItemsMode As Boolean
        Get
            Return mNewItemsMode
        End Get
        Set(value As Boolean)
            If mNewItemsMode <> value Then
                mNewItemsMode = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(NewItemsMode)))
            End If
        End Set
    End Property

    Public Sub AddItem(itm As HistoryItem)
        ItemsList.RemoveAll(Function(i) i.Category = itm.Category AndAlso i.Type = itm.Type AndAlso i.Id = itm.Id)
        itm.IsNewItem = True
        itm.Time = DateTime.Now
        ItemsList.Insert(0, itm)
        RefreshItems()
        NewItemsMode = True
        RaiseEvent ItemsChanged()
    End Sub

    ''' <summary>
    ''' Orders the entries newest first and drops those beyond MaxItems.
    ''' </summary>
    Public Sub RefreshItems()
        ItemsList.Sort(Function(a, b) b.Time.CompareTo(a.Time))
        If ItemsList.Count > MaxItems Then ItemsList.RemoveRange(MaxItems, ItemsList.Count - MaxItems)
    End Sub

    Public Sub Clear()
        ItemsList.Clear()
        NewItemsMode = False
        RaiseEvent ItemsChanged()
    End Sub
End Class
