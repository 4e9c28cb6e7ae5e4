' Builds a right-to-left HTML price list from database tables, writes it beside the application
' and opens it in the default viewer. Main appends the page header, a Persian-calendar date and
' the table header to fileString, then calls BuildHTMLFile, which walks the product tree
' recursively. GroupTelephones then supplies the footer's contact line. Both helpers depend on
' strConnectionString, so Main must set it before calling either one.
Imports System.Windows.Forms

Public Class clsQuameVio

    ''' <summary>
    ''' Both helpers open their own connections with this value.
    ''' </summary>
    Private strConnectionString As String
    Private dirPath As String = My.Application.Info.DirectoryPath
    Private filePath As String = IO.Path.Combine(dirPath, "NorvivexPriceList.html")
    ''' <summary>
    ''' Next number for the first column. It is shared by every recursive BuildHTMLFile call, so the
    ''' numbering runs through the whole tree instead of restarting in each group.
    ''' </summary>
    Private iRowNumber As Integer = 1
    ''' <summary>
    ''' Holds the whole page. It is appended to in document order and written to disk only at the
    ''' end of Main.
    ''' </summary>
    Private fileString As String = ""
    Private objPersianCalendar As New Globalization.PersianCalendar


    ''' <summary>
    ''' Any exception is shown in a message box rather than passed to the caller.
    ''' </summary>
    Public Sub Main(ByVal strConnString As String, ByVal iUserID As Integer, ByVal strPassword As String)
        Try

            ' Old files are deleted first because the final write appends, so a leftover page
            ' would otherwise stay in front of the new content.
            If My.Computer.FileSystem.FileExists(filePath) Then
                My.Computer.FileSystem.DeleteFile(filePath)
            End If
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(dirPath, "logo.jpg")) Then
                My.Computer.FileSystem.DeleteFile(IO.Path.Combine(dirPath, "logo.jpg"))
            End If

            ' The logo is saved next to the HTML file because the page refers to it by the
            ' relative name logo.jpg.
            My.Resources.logo.Save(IO.Path.Combine(dirPath, "logo.jpg"))

            strConnectionString = strConnString


            fileString += "<html><head><title>Norvivex Price List</title><style>" + vbCrLf
            fileString += ".tableRow{border: 1px solid gray;font-size:9pt;text-indent:5px;font-family:tahoma;}" + vbCrLf
            fileString += ".tableRow2{background-color: #d0d0d0;text-align: center;border: 1px solid gray;font-family:tahoma;font-size:10pt;text-indent:5px;font-weight:bold;}" + vbCrLf
            fileString += ".tableHeader{border: 1px solid gray;font-family:tahoma;font-size:10pt;text-align:center;}" + vbCrLf
            fileString += "</style></head><body dir='rtl'>" + vbCrLf


            fileString += "<table cellpadding='2' cellspacing='0' style='border: none;height:120px'>" + vbCrLf
            fileString += "<col width='130' /><col width='400' /><col width='220' />" + vbCrLf
            fileString += "<tr>" + vbCrLf
            fileString += "<td style='text-align:right;vertical-align:top;'>" + vbCrLf
            fileString += "<img src='logo.jpg' height='100' />" + vbCrLf
            fileString += "</td>" + vbCrLf
            fileString += "<td style='text-align:right;vertical-align:top;font-family:tahoma;font-size:24pt'>" + vbCrLf
            fileString += "گروه فنی نمونه<br/>" + vbCrLf
            fileString += "لیست قیمت محصولات</td>" + vbCrLf

            fileString += "<td style='font-size:12pt;text-align:left;'>" + vbCrLf
            fileString += "تاریخ: " + vbCrLf
            ' The date is written day/month/year in the Persian calendar, with each part converted
            ' to Persian digits.
            fileString += FarsiLibrary.Utils.toFarsi.Convert(objPersianCalendar.GetDayOfMonth(Date.Now).ToString) + "/"
            fileString += FarsiLibrary.Utils.toFarsi.Convert(objPersianCalendar.GetMonth(Date.Now).ToString) + "/"
            fileString += FarsiLibrary.Utils.toFarsi.Convert(objPersianCalendar.GetYear(Date.Now).ToString)
            fileString += "</td>" + vbCrLf
            fileString += "</tr>" + vbCrLf
            fileString += "</table>" + vbCrLf


            fileString += "<table cellpadding='2' cellspacing='0' style='border: 2px solid black;border-collapse: collapse;'>" + vbCrLf
            fileString += "<col width='40' />" + vbCrLf
            fileString += "<col width='300' />" + vbCrLf
            fileString += "<col width='300' />" + vbCrLf
            fileString += "<col width='100' />" + vbCrLf
            fileString += "<tr>" + vbCrLf
            fileString += "<th class='tableHeader'>" + vbCrLf
            fileString += "ردیف" + vbCrLf
            fileString += "</th>" + vbCrLf

            fileString += "<th class='tableHeader'>" + vbCrLf
            fileString += "نام محصول" + vbCrLf
            fileString += "</th>" + vbCrLf

            fileString += "<th class='tableHeader'>" + vbCrLf
            fileString += "توضیحات" + vbCrLf
            fileString += "</th>" + vbCrLf

            fileString += "<th class='tableHeader'>" + vbCrLf
            fileString += "قیمت(ریال)" + vbCrLf
            fileString += "</th>" + vbCrLf
            fileString += "</tr>" + vbCrLf

            ' Parent ID 0 selects the top-level records; recursion then adds every displayed
            ' descendant before the table is closed.
            Me.BuildHTMLFile(0)

            fileString += "</table>" + vbCrLf

            fileString += "<table cellpadding='2' cellspacing='0' style='border: none;height:70px;width:740px;'>" + vbCrLf
            fileString += "<tr>" + vbCrLf
            fileString += "<td style='text-align:center;text-indent:-30px;vertical-align:bottom;font-family:tahoma;font-size:8pt;font-weight:bold;'>" + vbCrLf
            fileString += "آدرس: شهر نمونه - نشانی نمونه - شماره 10" + vbCrLf
            fileString += "<br />" + vbCrLf
            fileString += "<br />" + vbCrLf

            fileString += GroupTelephones(iUserID) + vbCrLf
            fileString += "</tr>" + vbCrLf
            fileString += "</table>" + vbCrLf

            fileString += "</body></html>" + vbCrLf

            My.Computer.FileSystem.WriteAllText(Me.filePath, fileString, True)
            ' On Unix the quoted path is handed to xdg-open so that spaces in it survive;
            ' elsewhere Process.Start opens the file with its associated program.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", """" + filePath + """") Else Process.Start(filePath)
            System.Threading.Thread.Sleep(2000)
            ' Resetting the shared state lets the same instance build a fresh page on a later call
            ' to Main.
            fileString = ""
            iRowNumber = 1

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Adds a row for each displayed child of iParentID and, right after it, the rows of that
    ''' record's own children, giving a depth-first listing. Example: group A (iId 5) holding
    ''' products P1 and P2, followed by top-level group B, yields the rows A, P1, P2, B, with P1 and
    ''' P2 numbered 1 and 2.
    ''' </summary>
    Private Sub BuildHTMLFile(ByVal iParentID As Integer)
        Try
            ' Only rows with bwebshow = 1 are fetched, and children are reached only through their
            ' parent, so a hidden group also hides its whole subtree.
            Dim strSQL As String = "SELECT * FROM tblIMS_GroupComponentProduct " + _
                                   "WHERE bwebshow = 1 and iParentID = @iParentID ORDER BY iTreeId"

            Dim sqlConnection As New SqlClient.SqlConnection(strConnectionString)
            Dim dataAdaptor As New SqlClient.SqlDataAdapter(strSQL, sqlConnection)
            dataAdaptor.SelectCommand.Parameters.AddWithValue("@iParentID", iParentID)
            Dim dataSet As New DataSet

            ' All rows are loaded into the DataSet and the connection is disposed before the loop,
            ' so no connection stays open during the recursion.
            Using sqlConnection
                sqlConnection.Open()
                dataAdaptor.Fill(dataSet, "tblIMS_GroupComponentProduct")
                sqlConnection.Close()
            End Using


            For Each dr As DataRow In dataSet.Tables("tblIMS_GroupComponentProduct").Rows

                fileString += "<tr>" + vbCrLf
                ' Type 0 is a group heading. It is not numbered and does not advance iRowNumber.
                If dr("iType").ToString = "0" Then
                    fileString += "<td class='tableRow2' colspan='4'>" + vbCrLf
                    fileString += dr("chName").ToString
                    fileString += "</td>" + vbCrLf


                Else
                    fileString += "<td style='border: 1px solid gray;text-indent:5px;font-size:11pt;text-align:center;'>" + vbCrLf
                    fileString += FarsiLibrary.Utils.toFarsi.Convert(iRowNumber.ToString)
                    fileString += "</td>" + vbCrLf

                    fileString += "<td class='tableRow'>" + vbCrLf
                    fileString += dr("chName").ToString
                    fileString += "</td>" + vbCrLf

                    fileString += "<td class='tableRow'>" + vbCrLf
                    fileString += dr("chNote").ToString
                    fileString += "</td>" + vbCrLf

                    fileString += "<td style='border: 1px solid gray;text-indent:5px;font-size:11pt;text-align:center;'>" + vbCrLf
                    ' The price is printed as stored, with only its digits converted.
                    fileString += FarsiLibrary.Utils.toFarsi.Convert(dr("iPrice").ToString)
                    fileString += "</td>" + vbCrLf

                    iRowNumber += 1

                End If

                fileString += "</tr>" + vbCrLf


                ' This call is made for product rows as well as headings; a record with no
                ' children simply returns no rows.
                Me.BuildHTMLFile(dr("iId"))

            Next

        Catch ex As Exception
            ' An error ends only this level's loop; the caller's loop continues, so the page is
            ' still written with the rows added so far.
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    Public Function GroupTelephones(ByVal iUserID As Integer)
        Dim strTelephone As String = ""
        Try
            Dim strSQL As String

            ' If a row matches this user, the first returned row's iUserId picks the text;
            ' otherwise the passed ID does. Example: a user whose row has iUserId 501 gets the 501
            ' text, whatever their own ID.
            strSQL = "SELECT * FROM tblIMS_UserAccess WHERE iPId = @iPId"
            Dim sqlConnection As New SqlClient.SqlConnection(strConnectionString)
            Dim dataAdaptor As New SqlClient.SqlDataAdapter(strSQL, sqlConnection)
            dataAdaptor.SelectCommand.Parameters.AddWithValue("@iPId", iUserID)
            Dim dataSet As New DataSet

            Using sqlConnection
                sqlConnection.Open()
                dataAdaptor.Fill(dataSet, "tblIMS_UserAccess")
                sqlConnection.Close()
            End Using

            If dataSet.Tables("tblIMS_UserAccess").Rows.Count() = 0 Then
                Select Case iUserID
                    Case 501
                        strTelephone = "تلفن: 55501030"
                    Case 546
                        strTelephone = "تلفن: 55501046"
                    Case Else
                        strTelephone = "تلفن: 55501001"
                End Select
            Else
                Select Case dataSet.Tables("tblIMS_UserAccess").Rows(0).Item("iUserId")
                    Case 501
                        strTelephone = "تلفن: 55501030"
                    Case 546
                        strTelephone = "تلفن: 55501046"
                    Case Else
                        strTelephone = "تلفن: 55501001"
                End Select
            End If

        Catch ex As Exception
            ' After an error the initial empty string is returned, so the footer has no telephone
            ' text.
            MessageBox.Show(ex.Message)
        End Try

        Return strTelephone
    End Function

End Class
