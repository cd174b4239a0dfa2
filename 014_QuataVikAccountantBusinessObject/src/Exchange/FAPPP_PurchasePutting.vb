' Imports one fixed-asset purchase document from exchange data. Import validates the fields, then
' fills and stores a business document through inherited helpers, then imports the attachments
' against the stored document.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports System.Web.Services
Imports System.ServiceModel
Imports System.Runtime.InteropServices


Namespace Exchange
	<ComVisible(True)> _
	<ClassInterface(ClassInterfaceType.AutoDual)> _
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
	<Guid("2A81BEDF-FE5A-46DA-A691-8C958A1A1C1F")> _
	Public Class FAPPP_PurchasePutting
        Inherits InvNum


        ''' <summary>
        ''' Required in the serialized contract, so a missing element fails deserialization.
        ''' </summary>
        <DataMember(Order:=14, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property ExpDate() As DateTime



		<ComVisible(False)> _
		Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
			Dim stRequest As StoreRequest = CreateStoreRequest(mode)
			' Validation gets True when the request makes a draft or when this record is marked
			' deleted.
			DoAttributeValidations(stRequest.MakeDraft OrElse Me.IsDeleted)
			Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
			Dim doc As New QuataVik.Accountant.BusinessObjects.FAPPP_PurchasePutting(bos)
			InitializeDocument(bos, doc)
			StoreDocument(bos, doc, stRequest, False)
			Dim attManager As New Core.Attachments.AttachmentsManager(bosBase)
			' Runs after StoreDocument, so the attachments are keyed by the stored document's
			' DocISN.
			attManager.Import(doc.DocISN, Me.Attachments)
		End Sub
	End Class
End Namespace
