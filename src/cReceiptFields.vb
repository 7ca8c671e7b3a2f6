' Builds the fixed catalogue of field definitions offered when designing a receipt. Each entry
' pairs a line type with a field type, a caption, a numeric setting, an alignment and sample
' content. The constructor fills the list once in a set order, and GetFields hands that same list
' to callers. Sample content mixes fixed placeholders with live values: the current terminal's
' description and the current date and time.
Imports CustomControl

Public Class cReceiptFields

    Private arrFields As ArrayList

    ''' <summary>
    ''' Returns the internal ArrayList itself, so changes made by a caller alter this object's
    ''' catalogue.
    ''' </summary>
    Public ReadOnly Property GetFields() As ArrayList
        Get
            Return arrFields
        End Get
    End Property

    Public Sub New(ByVal objThisEcr As cECRRec, ByVal objOptions As cOptionsRec)


        arrFields = New ArrayList

        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.UserText, "USER TEXT", 10, StringAlignment.Near, "<Enter Text>"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.Terminal, "Terminal", 10, StringAlignment.Near, objThisEcr.Description))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.TransactionNo, "TransactionNo", 10, StringAlignment.Near, "000001"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.Clerk, "Clerk", 15, StringAlignment.Near, "Clerk 001"))
        ' The date is captured once so the date and time parts of the sample come from the same
        ' instant.
        Dim dtNow As Date = Date.Now
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.DateTime, "DateTime", 10, StringAlignment.Near, cUtilities.FormatDateString(dtNow, False, "/") & " " & dtNow.ToShortTimeString))
        ' Monetary and count samples use Far alignment, so they line up against the end of the
        ' field, while captions and text use Near.
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.Change, "Change", 10, StringAlignment.Far, "0.00"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.Total, "Total Value", 10, StringAlignment.Far, "0.00"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Normal, ReceiptDesign.eFieldType.TotalItems, "Total Items", 10, StringAlignment.Far, "1"))

        ' Header, footer and transaction-info entries each stand for a whole block of text lines,
        ' which is why each has its own line type and field type and is centred.
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.HeaderText, ReceiptDesign.eFieldType.HeaderText, "HeaderTextLines", 30, StringAlignment.Center, "Header Text Lines"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.FooterText, ReceiptDesign.eFieldType.FooterText, "FooterTextLines", 30, StringAlignment.Center, "Footer Text Lines"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.TransactionInfoText, ReceiptDesign.eFieldType.TransactionInfoText, "TransactionInfoTextLines", 30, StringAlignment.Center, "Transaction Info Lines"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Items, ReceiptDesign.eFieldType.ItemQty, "Item Qty", 5, StringAlignment.Near, "1"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Items, ReceiptDesign.eFieldType.ItemDesc, "Item Description", 20, StringAlignment.Near, "Plu Description"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Items, ReceiptDesign.eFieldType.ItemValue, "Item Value", 13, StringAlignment.Far, "0.00"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Tender, ReceiptDesign.eFieldType.TenderDescription, "Payment Description", 5, StringAlignment.Near, "Cash"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Tender, ReceiptDesign.eFieldType.TenderValue, "Payment Value", 20, StringAlignment.Far, "0.00"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Tax, ReceiptDesign.eFieldType.TaxDescription, "Tax Description", 5, StringAlignment.Near, "Vat"))
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.Tax, ReceiptDesign.eFieldType.TaxValue, "Tax Value", 20, StringAlignment.Far, "0.00"))
        ' UserText appears twice: once as a Normal-line field at the top and once here under the
        ' UserText line type, with a different caption.
        arrFields.Add(New cReceiptFieldsRec(ReceiptDesign.eLineType.UserText, ReceiptDesign.eFieldType.UserText, "Text", 10, StringAlignment.Near, "<Enter Text>"))

    End Sub

End Class
