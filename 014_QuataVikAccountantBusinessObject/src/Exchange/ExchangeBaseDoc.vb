' Provides the base for exchange documents imported into the accounting system. It carries
' serialized flags for draft, deleted and whether the document has system-generated entries, along
' with an optional list of manual entry rows and extension XML. CreateStoreRequest turns the
' import mode and those flags into a StoreRequest. GetEntriesList converts ManualEntryRow items
' into engine entry rows bound to a given document. StoreDocument uses both to decide whether to
' replace the document's entries, how many times to store it, and whether to delete it afterwards.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Xml
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange
   <ComVisible(True)> _
   <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
   Public MustInherit Class ExchangeBaseDoc
      Inherits ExchangeBase

      ''' <summary>
      ''' Holds arbitrary extra XML; because EmitDefaultValue is False, the member is left out of
      ''' serialized output while it is Nothing.
      ''' </summary>
      Private _Extension As XmlNode()
      <DataMember(IsRequired:=False, Order:=100, EmitDefaultValue:=False)> _
      Public Property Extension() As XmlNode()
         Get
            Return _Extension
         End Get
         Set(ByVal value As XmlNode())
            _Extension = value
         End Set
      End Property


      ''' <summary>
      ''' Read by CreateStoreRequest only in PreserveState mode, where a draft or a deleted document
      ''' is stored as a draft.
      ''' </summary>
      Private _IsDraft As Boolean
      <DataMember(IsRequired:=False, Order:=101)> _
      Public Property IsDraft() As Boolean
         Get
            Return _IsDraft
         End Get
         Set(ByVal value As Boolean)
            _IsDraft = value
         End Set
      End Property

      ''' <summary>
      ''' When True, StoreDocument does not load ManualEntriesList onto the document and instead
      ''' asks for system entries to be regenerated on a store.
      ''' </summary>
      Private _DocHasSystemEntries As Boolean
      <DataMember(IsRequired:=False, Order:=102)> _
      Public Property DocHasSystemEntries() As Boolean
         Get
            Return _DocHasSystemEntries
         End Get
         Set(ByVal value As Boolean)
            _DocHasSystemEntries = value
         End Set
      End Property

      ''' <summary>
      ''' Copied onto the document by StoreDocument; Nothing leaves the document's existing entries
      ''' in place.
      ''' </summary>
      Private _ManualEntriesList As List(Of ManualEntryRow)
      <DataMember(IsRequired:=False, Order:=103)> _
      Public Property ManualEntriesList() As List(Of ManualEntryRow)
         Get
            Return _ManualEntriesList
         End Get
         Set(ByVal value As List(Of ManualEntryRow))
            _ManualEntriesList = value
         End Set
      End Property

      ''' <summary>
      ''' Makes StoreDocument call Delete(False) after the last store; in PreserveState mode it also
      ''' forces MakeDraft.
      ''' </summary>
      Private _IsDeleted As Boolean
      <DataMember(IsRequired:=False, Order:=104)> _
      Public Property IsDeleted() As Boolean
         Get
            Return _IsDeleted
         End Get
         Set(ByVal value As Boolean)
            _IsDeleted = value
         End Set
      End Property

      <ComVisible(False)> _
      Public Overrides Sub Import(ByVal bos As BusinessObjectsServerBase, ByVal mode As ImportMode)

      End Sub

      ''' <summary>
      ''' Every request is marked as imported, and only MakeDraft depends on the mode. For example,
      ''' PreserveState with IsDraft False and IsDeleted True gives MakeDraft True, so a deleted
      ''' document is stored as a draft before it is deleted. Any other ImportMode value leaves
      ''' MakeDraft at its StoreRequest default.
      ''' </summary>
      <ComVisible(False)> _
      Public Function CreateStoreRequest(mode As ImportMode) As StoreRequest
         Dim sr As New StoreRequest() With {
            .IsImported = True
         }
         Select Case mode
            Case ImportMode.PreserveState
               sr.MakeDraft = (IsDraft OrElse IsDeleted)

            Case ImportMode.MakeDraft
               sr.MakeDraft = True

            Case ImportMode.MakeRegistered
               sr.MakeDraft = False

         End Select

         Return sr
      End Function

      ''' <summary>
      ''' Maps each ManualEntryRow field by field onto a new EntriesEngine.EntriesRow bound to doc,
      ''' keeping the input order. Partner codes go to the PartCode properties and the amounts go to
      ''' SummCurr and SummNCC. The rows are not attached to doc here; callers pass each one to
      ''' AddNewEntry after SetNewEntryList.
      ''' </summary>
      Protected Friend Function GetEntriesList(doc As Document, ByVal entriesList As List(Of ManualEntryRow)) As List(Of EntriesEngine.EntriesRow)
         Dim el As New List(Of EntriesEngine.EntriesRow)
         For Each entry As ManualEntryRow In entriesList
            'Load-ը կատարելու չէ չնայած DocHasSystemEntries-ի արժեքին
            el.Add(New EntriesEngine.EntriesRow(doc) With { _
                   .SyntAccountCodeDb = entry.SyntAccountCodeDb, _
                   .PartCodeDb = entry.PartnerCodeDb, _
                   .Analytic1CodeDb = entry.Analytic1CodeDb, _
                   .Analytic2CodeDb = entry.Analytic2CodeDb, _
                   .CurrCodeDb = entry.CurrCodeDb, _
                   .SyntAccountCodeCr = entry.SyntAccountCodeCr, _
                   .PartCodeCr = entry.PartnerCodeCr, _
                   .Analytic1CodeCr = entry.Analytic1CodeCr, _
                   .Analytic2CodeCr = entry.Analytic2CodeCr, _
                   .CurrCodeCr = entry.CurrCodeCr, _
                   .SummCurr = entry.AmountInCurr, _
                   .SummNCC = entry.AmountNCC, _
                   .Comment = entry.Comment, _
                   .Op = entry.OP, _
                   .IsSystemGenerated = entry.IsSystemGenerated _
            })
         Next entry

         Return el
      End Function

      ''' <summary>
      ''' Picks one of three paths from the document's capabilities: no entries allowed, manual
      ''' entries only, or manual plus system-generated entries. Every path stores the document at
      ''' least once with sr, and IsDeleted always leads to Delete(False) after the final store. sr
      ''' is changed in place, so the caller's request object shows those changes afterwards.
      ''' </summary>
      Protected Sub StoreDocument(ByVal bos As BusinessObjectsServer, ByVal doc As Document, ByVal sr As StoreRequest, Optional reloadDocToStoreEntries As Boolean = False)
         If doc.AllowCreateAnyEntries = True Then
            If doc.AllowGenerateSystemEntries Then
               ' The first store regenerates only when the document type allows regeneration while
               ' storing as draft and the import said system entries exist; DocHasSystemEntries
               ' False gives RegenerateEntries False whatever the type allows.
               sr.RegenerateEntries = (doc.AllowRegenerateSystemEntriesWhenStoreAsDraft AndAlso Me.DocHasSystemEntries)

               ' Imported rows replace the document's entries only when there are no system
               ' entries and at least one row arrived; a Nothing or empty list keeps the current
               ' entries.
               If Me.DocHasSystemEntries = False Then
                  If Me.ManualEntriesList IsNot Nothing AndAlso Me.ManualEntriesList.Count > 0 Then
                     doc.SetNewEntryList()
                     For Each entry In Me.GetEntriesList(doc, Me.ManualEntriesList)
                        doc.AddNewEntry(entry)
                     Next
                  End If
               End If

               doc.Store(sr)

               ' Here regeneration already happened during the first store, so no second store
               ' follows and only the deletion remains.
               If doc.AllowRegenerateSystemEntriesWhenStoreAsDraft Then
                  If Me.IsDeleted Then
                     doc.Delete(False)
                  End If
               Else

                  ' Otherwise, a document with system entries gets a second store in
                  ' regenerate-or-delete mode, which regenerates only when the request is not a
                  ' draft and has IsDataChanged cleared.
                  If Me.DocHasSystemEntries Then
                     sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries
                     sr.RegenerateEntries = Not sr.MakeDraft
                     sr.IsDataChanged = False
                  End If

                  ' With reloadDocToStoreEntries, the second store and the deletion run on
                  ' documents loaded by ISN through bos.CS(), using one LoadDocument call for
                  ' each, rather than on doc.
                  If reloadDocToStoreEntries Then
                     If Me.DocHasSystemEntries Then
                        bos.CS().LoadDocument(doc.ISN, False).Store(sr)

                        If Me.IsDeleted Then
                           bos.CS().LoadDocument(doc.ISN, False).Delete(False)
                        End If
                     Else 'Doc does not have system entries

                        If Me.IsDeleted Then
                           doc.Delete(False)
                        End If
                     End If
                  Else

                     ' Without reloading, doc itself is stored a second time with the modified sr.
                     If Me.DocHasSystemEntries Then

                        doc.Store(sr)
                     End If

                     If Me.IsDeleted Then
                        doc.Delete(False)
                     End If
                  End If

               End If
            Else

               ' Here any non-Nothing list replaces the entries, so an empty list clears them,
               ' unlike the Count > 0 check in the system-entries branch.
               If Me.ManualEntriesList IsNot Nothing Then
                  doc.SetNewEntryList()

                  For Each entry In Me.GetEntriesList(doc, Me.ManualEntriesList)
                     doc.AddNewEntry(entry)
                  Next
               End If

               doc.Store(sr)

               If Me.IsDeleted Then
                  doc.Delete(False)
               End If
            End If
         Else '/// If doc.AllowCreateAnyEntries = False

            ' Document types that allow no entries are stored unchanged; ManualEntriesList and
            ' DocHasSystemEntries play no part.
            doc.Store(sr)

            If Me.IsDeleted Then
               doc.Delete(False)
            End If
         End If

      End Sub
   End Class
End Namespace
