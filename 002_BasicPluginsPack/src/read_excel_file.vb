' Reads one worksheet of an Excel workbook through the Jet OLE DB provider into a DataSet, then
' writes it out as an XML document and walks its rows. For each row, every column becomes a value
' named after its lowercased element name. for_each is raised, and the same values are then reset
' to Nothing so they do not carry into the next row. Afterwards the whole document is published in
' data_document with data_returned, or no_data is raised when there were no records. Failures are
' reported through Raise_Error and leave Return_StopProcessingThis.
Imports gfCore
Imports gfInterface.Utils

<System.ComponentModel.Description("Read a delimited or fixed-width text file (csv, tab delimited etc)."), gfCore.Group("Data")> Public Class read_excel_file

    Inherits gfCore.gfAction

    ''' <summary>
    ''' The event and value fields are declared without New, so they exist only once this
    ''' constructor has run.
    ''' </summary>
    Public Sub New()
        for_each = New gfEventClass("for_each")
        no_data = New gfEventClass("no_data")
        data_returned = New gfEventClass("data_returned")
        data_document = New gfValueClass("data_document")

    End Sub

    ''' <summary>
    ''' Default sheet used when Execute is called without Sheet_Name.
    ''' </summary>
    Private Const SHEET_NAME As String = "Sheet1"

    <System.ComponentModel.Description("Raised for each row of data")> Public for_each As gfEventClass
    <System.ComponentModel.Description("Raised for each row of data")> Public no_data As gfEventClass
    <System.ComponentModel.Description("Raised for each row of data")> Public data_returned As gfEventClass

    <System.ComponentModel.Description("An XML document made from the data.")> Public data_document As gfValueClass

    Public Function Execute(<System.ComponentModel.Description("Source data file.")> ByVal From_File As String,
            <System.ComponentModel.Description("Sheet to import data from")> Optional ByVal Sheet_Name As String = SHEET_NAME
            ) As read_excel_file.eReturnCode

        Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis

        Try

            Dim adaptr As System.Data.OleDb.OleDbDataAdapter
            Dim cnnctn As System.Data.OleDb.OleDbConnection
            Dim memXMLWriter As System.Xml.XmlTextWriter
            Dim xmlDoc As System.Xml.XmlDocument
            Dim dtSet As System.Data.DataSet

            ' Extended property telling Jet to open the data source as an Excel workbook.
            Dim meta As String = "Excel 8.0;"
            Dim path As String = From_File
            ' Jet addresses a whole worksheet as its name followed by "$" inside brackets.
            ' Removing "]" keeps the name from closing the bracket early, so "My]Data" becomes
            ' "[MyData$]".
            Dim table As String = "[" & Replace(Sheet_Name, "]", "") & "$]"

            Dim cnnctnStr As String = "Provider=Microsoft.Jet.OLEDB.4.0;" &
                "Data Source=" & path & ";" &
                "Extended Properties=" & meta

            Dim rcd As System.Xml.XmlNode
            Dim rcd_item As System.Xml.XmlNode
            Dim rcd_items As System.Xml.XmlNodeList

            ' Mono has no OLE DB: a connection made there throws again from its finalizer, which ends the process.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New PlatformNotSupportedException("The Jet OLE DB provider needs Windows.")
            cnnctn = New System.Data.OleDb.OleDbConnection(cnnctnStr)
            ' The connection is never opened here; Fill opens a closed connection itself and
            ' closes it again when it finishes.
            adaptr = New System.Data.OleDb.OleDbDataAdapter("select * from " & table, cnnctn)

            ' The DataSet name becomes the root element of the XML written below. Renaming the
            ' table to "record" makes each row a record element, which is exactly what the
            ' "table/record" query selects.
            dtSet = New System.Data.DataSet("table")
            adaptr.Fill(dtSet)

            dtSet.Tables.Item(0).TableName = "record"

            memXMLWriter = gfInterface.Utils.GetInMemoryXMLWriter
            dtSet.WriteXml(memXMLWriter)
            dtSet.Dispose()

            xmlDoc = gfInterface.Utils.ConvertXmlTextWriterToXMLDocument(memXMLWriter)
            memXMLWriter = Nothing

            rcd_items = xmlDoc.SelectNodes("table/record")

            For Each rcd_item In rcd_items

                ' DataSet.WriteXml leaves out columns that are null in a row. Such a column is
                ' therefore neither set nor cleared for that row, and a row with no elements at
                ' all is skipped.
                If rcd_item.ChildNodes.Count > 0 Then

                    For Each rcd In rcd_item.ChildNodes
                        ' The value name is the column's XML element name in lower case, so a
                        ' column "Name" sets the value "name".
                        Raise_SetValue(New gfValueClass(rcd.Name.ToLower), rcd.InnerText, False, False)
                    Next

                    Raise_Event(for_each, Nothing)

                    For Each rcd In rcd_item.ChildNodes
                        ' Resets the same names after the event so a later row that lacks a column
                        ' does not see this row's data.
                        Raise_SetValue(New gfValueClass(rcd.Name.ToLower), Nothing, False, False)
                    Next

                End If
            Next

            ' This counts every record element, including empty rows that raised no for_each.
            If rcd_items.Count > 0 Then

                Raise_SetValue(data_document, xmlDoc, False, False)
                Raise_Event(data_returned, Nothing)

            Else

                Raise_Event(no_data, Nothing)

            End If
            mReturn = eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try
        Return mReturn
    End Function

End Class
