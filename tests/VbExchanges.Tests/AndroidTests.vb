Imports System.IO
Imports JalreTia
Imports Xunit

''' <summary>011 Import/Export Android: CSV lists to the phone app's FTP server, its documents back as operations.</summary>
<Collection("VbExchanges")>
Public Class AndroidTests

    ''' <summary>
    ''' The shared fixture supplies the FTP server's port and its home folder, which is where the
    ''' phone's files are put and where the uploaded lists are read back.
    ''' </summary>
    Private ReadOnly fx As ExchangesFixture

    Public Sub New(fx As ExchangesFixture)
        Me.fx = fx
    End Sub

    ''' <summary>
    ''' Builds an Android server that logs into the fixture's FTP server on localhost as "android",
    ''' sends automatically and guesses each document's type. The password is a parameter so that
    ''' one test can give a wrong one.
    ''' </summary>
    Private Function AndroidServer(folder As String, Optional password As String = "s3cret") As DeviceServer
        Return NewServer("Import/Export Android", Sub(s)
                                                      s.StartTypeSendData = StartTypes.Automatic
                                                      s.GlobalExchangeFolder = folder & "/"
                                                      s.FTPServerAddress = "127.0.0.1:" & fx.FtpPort
                                                      s.UserLogin = "android"
                                                      s.UserPassword = password
                                                      s.DocumentType = MIOperation.Auto
                                                  End Sub)
    End Function

    ''' <summary>A document of the phone app: lines Acct;Opertype;ObjectID;PartnerID;UserID;GoodID;Qtty;PriceOut;Time;..;Note.</summary>
    Private Sub PutDocument(name As String, number As String, operType As Integer, note As String, lines As Double()(), Optional payment As Boolean = True)
        ' Writes NAME_S<number>.csv, one line per {goodID, qtty, price}. The fixed fields 7,
        ' operType, 1, 1, 1 fill Acct, Opertype, ObjectID, PartnerID and UserID, and four empty
        ' fields sit between Time and Note.
        File.WriteAllLines(Path.Combine(fx.FtpHome, name & "_S" & number & ".csv"),
                           lines.Select(Function(l) String.Join(";", "7", operType, 1, 1, 1, l(0), l(1), l(2), "2026-12-01 10:30:00", "", "", "", "", note)))
        ' The payment file NAME_P<number>.csv holds the sum of qtty*price. For the sale below that
        ' is 2*10.5 + 3*4 = 33. With payment:=False only the S file is written.
        If payment Then File.WriteAllText(Path.Combine(fx.FtpHome, name & "_P" & number & ".csv"), String.Join(";", "7", operType, 1, lines.Sum(Function(l) l(1) * l(2))) & vbCrLf)
    End Sub

    <Fact>
    Public Sub Exchange_UploadsTheListsAndImportsTheSaleAndTheDeliveryFromTheFtpServer()
        ' The tag makes names and notes unique to this run, so queries by Note and the file
        ' patterns only find this test's rows and files.
        Dim t As String = Tag(), folder As String = NewFolder()
        Dim good1 As Integer = NewGood("A1" & t, 5), good2 As Integer = NewGood("A2" & t, 2)
        ' Opertype 2 is a sale and opertype 1 is a delivery.
        PutDocument("A" & t, "000001", 2, "Android sale " & t, {New Double() {good1, 2, 10.5}, New Double() {good2, 3, 4}})
        PutDocument("B" & t, "000002", 1, "Android delivery " & t, {New Double() {good2, 5, 3}})

        Dim server As DeviceServer = AndroidServer(folder)
        ' The asserts come right after, so the exchange is expected to be finished when
        ' StartWorking returns.
        server.StartWorking()
        Remove(server)

        Assert.Equal("Imported 2 document(s)", server.ServerMessage)
        Dim sale As DataRow() = Rows("SELECT Acct, GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Note = ? ORDER BY GoodID", "Android sale " & t)
        Assert.Equal({good1, good2}, sale.Select(Function(r) CInt(r("GoodID"))))
        Assert.Equal({2.0, 3.0}, sale.Select(Function(r) CDbl(r("Qtty"))))
        Assert.Equal({10.5, 4.0}, sale.Select(Function(r) CDbl(r("PriceOut"))))
        ' The 33 from the payment file must land as a Mode 1 payment under the imported sale's
        ' Acct.
        Assert.Equal(33.0, CDbl(Scalar("SELECT SUM(Qtty) FROM payments WHERE OperType = 2 AND Acct = ? AND Mode = 1", sale(0)("Acct"))))
        Dim delivery As DataRow() = Rows("SELECT GoodID, Qtty, PriceIn FROM operations WHERE OperType = 1 AND Note = ?", "Android delivery " & t)
        Assert.Equal(good2, CInt(delivery.Single()("GoodID")))
        Assert.Equal(5.0, CDbl(delivery(0)("Qtty")))
        Assert.Equal(3.0, CDbl(delivery(0)("PriceIn")))
        ' The phone's files were taken off the server and archived; the lists went up in their place.
        Assert.Empty(Directory.GetFiles(fx.FtpHome, "?" & t & "_*"))
        ' Four files are the S and P files of both documents. "?" matches the one-letter prefix A
        ' or B.
        Assert.Equal(4, Directory.GetFiles(Path.Combine(folder, "ARCHIVE", "IN"), "?" & t & "_*").Length)
        Dim items As String() = File.ReadAllLines(Path.Combine(fx.FtpHome, "Items.csv"))
        Assert.Equal("ID;Code;Name;Name2;Barcode1;Barcode2;Barcode3;PriceOut;GroupID", items(0))
        ' good1 must appear in the uploaded list with its code and name after the ID.
        Assert.Contains(good1 & ";A1" & t & ";Good A1" & t & ";Good A1" & t & "; ;;;10;1", items)
        Assert.True(File.Exists(Path.Combine(fx.FtpHome, "Users.csv")))
    End Sub

    <Fact>
    Public Sub DeliveryChosenAsTheType_ImportsEachDocumentAsADelivery()
        Dim t As String = Tag(), folder As String = NewFolder()
        Dim good As Integer = NewGood("A3" & t, 2)
        PutDocument("E" & t, "000005", 1, "Android chosen delivery " & t, {New Double() {good, 4, 3}})

        Dim server As DeviceServer = AndroidServer(folder)
        ' The server's own DocumentType replaces the Auto written in its section before the job
        ' starts.
        server.DocumentType = MIOperation.Delivery
        server.StartWorking()
        Remove(server)

        Assert.Equal(4.0, CDbl(Scalar("SELECT Qtty FROM operations WHERE OperType = 1 AND Note = ?", "Android chosen delivery " & t)))
    End Sub

    <Fact>
    Public Sub DocumentWithoutPayment_IsLeftInTheExchangeFolderAndNothingIsImported()
        Dim t As String = Tag(), folder As String = NewFolder()
        ' Without the P file the S document is not taken as importable. It uses good 1 at price 2.
        PutDocument("C" & t, "000003", 2, "Android unpaid " & t, {New Double() {1, 1, 2}}, payment:=False)

        Dim server As DeviceServer = AndroidServer(folder)
        server.StartWorking()
        Remove(server)

        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE Note = ?", "Android unpaid " & t)))
        ' The expected message, trailing space included, is compared exactly.
        Assert.Equal("There are no documents available for import ", server.ServerMessage)
        ' The unpaid S file was still brought down into the local exchange folder but was not
        ' archived.
        Assert.True(File.Exists(Path.Combine(folder, "C" & t & "_S000003.csv")))
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "ARCHIVE", "IN")))
    End Sub

    <Fact>
    Public Sub WrongFtpPassword_StopsTheJobAndLeavesThePhonesFilesOnTheServer()
        Dim t As String = Tag(), folder As String = NewFolder()
        PutDocument("D" & t, "000004", 2, "Android refused " & t, {New Double() {1, 1, 2}})

        Dim server As DeviceServer = AndroidServer(folder, "wrong")
        server.StartWorking()

        Assert.False(server.Started)
        ' Items.csv is still written locally, so the lists are built before the failing login.
        Assert.True(File.Exists(Path.Combine(folder, "Items.csv")))
        ' Both of the phone's files remain on the FTP server.
        Assert.Equal(2, Directory.GetFiles(fx.FtpHome, "D" & t & "_*").Length)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE Note = ?", "Android refused " & t)))
        Remove(server)
        ' The job left these files in the fixture's FTP home, so the test deletes them itself.
        For Each f As String In Directory.GetFiles(fx.FtpHome, "D" & t & "_*")
            File.Delete(f)
        Next
    End Sub

End Class
