''' <summary>
''' Drives the main form's three data buttons against the real database and, for sending, against a
''' Testserver. Each test empties the tables it uses with Sql and inserts its own rows. It then gets
''' a connected and checked form through Bereit, clicks one button, and waits for either a server
''' line or the re-enabled button. Only then does it compare received lines, list box messages and
''' rows written back. Finally always closes the connection, so the next test's fresh form starts
''' without one.
''' </summary>
Public Class DatenTests

    ' Verbunden mit dem Testserver und geprüft, wie ein Benutzer es tut: danach sind die Datenknöpfe frei.
    Private Shared Function Bereit(ByVal server As Testserver) As frm_Hauptmaske
        ' Verbunden returns only once the server has received the license login line, so the check
        ' click that follows is what enables the data buttons.
        Dim f As frm_Hauptmaske = VerbindungTests.Verbunden(server)
        f.B_VerbindungPruefen.PerformClick()
        Return f
    End Function

    <Fact>
    Public Sub AdressenSenden_NurAdressenart2()
        Sql("DELETE FROM tbl_AD_Adressen")
        ' Two of the three addresses have AdressenArt 2, so both count messages expect 2 and
        ' number 2 must stay out.
        Sql("INSERT INTO tbl_AD_Adressen (AdressenNr, AdressenArt, Name_Vorname) VALUES (1, 2, 'Max Muster'), (2, 1, 'Lieferant'), (3, 2, 'Erika Muster')")
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Bereit(server)
        Try
            f.B_AdressenSenden.PerformClick()
            ' Sending runs while the test waits, and only this assert polls; the later ones assume
            ' the remaining lines have arrived by then.
            Assert.True(Warten(Function() server.Enthaelt("client.Adressen.|AdressenNr;3;")))
            Assert.Contains("Adressen: Anzahl 2 wurden gesendet.", Liste(f))
            ' The confirmation line carries the form's mobile identifier, a slash and the received
            ' count.
            Assert.True(server.Enthaelt("client.Adressen.Anzahl|" & f.T_MobilKennung.Text & " / Adressen: Anzahl 2 wurden empfangen."))
            ' Each row travels as "client.Adressen.|" followed by alternating column names and
            ' values, each ended by a semicolon, so a prefix match checks the leading columns.
            Assert.True(server.Enthaelt("client.Adressen.|AdressenNr;1;AdressenArt;2;Name_Vorname;Max Muster;"))
            Assert.False(server.Enthaelt("client.Adressen.|AdressenNr;2;"))
        Finally
            ' Runs even when an assert fails, so a leftover connection cannot disturb the next
            ' test.
            VerbindungSchliessen("")
        End Try
    End Sub

    <Fact>
    Public Sub BelegeSenden_GepruefteUngesendeteMitPositionenUndTexten()
        Sql("DELETE FROM tbl_FA02_Rechnung")
        Sql("DELETE FROM tbl_FA02_Rechnung_Positionen")
        Sql("DELETE FROM tbl_FA02_Lieferschein")
        ' R1 is checked (geprueft02 = 1) and unsent (MobilStatus 0), while R2 is unchecked, so
        ' only R1 qualifies; its address holds a CRLF passed as @p0.
        Sql("INSERT INTO tbl_FA02_Rechnung (RechnungNr, geprueft02, MobilStatus, Adresse, Freiertext2) VALUES ('R1', 1, 0, @p0, 'Kopf'), ('R2', 0, 0, NULL, NULL)", "Firma" & vbCrLf & "Strasse 1")
        Sql("INSERT INTO tbl_FA02_Rechnung_Positionen (RechnungNr, Text01) VALUES ('R1', @p0)", "Pos" & vbCrLf & "zwei")
        Sql("INSERT INTO tbl_FA02_Lieferschein (LieferscheinNr, geprueft02, MobilStatus, Notiz) VALUES ('L1', 1, 0, 'bitte klingeln')")
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Bereit(server)
        Try
            f.B_BelegeSenden.PerformClick()
            ' The rich-text line of delivery note L1 is the awaited sign that sending got that
            ' far; the other asserts do not wait.
            Assert.True(Warten(Function() server.Enthaelt("client.Lieferscheine.RichTextString|L1;Freiertext;")))
            ' A line break inside a value arrives as "|", so "Firma" CRLF "Strasse 1" becomes
            ' "Firma|Strasse 1", and the empty MobilDatum shows as two adjacent semicolons.
            Assert.True(server.Enthaelt("client.Rechnungen.|RechnungNr;R1;geprueft02;1;MobilStatus;0;MobilDatum;;Adresse;Firma|Strasse 1;"))
            Assert.False(server.Enthaelt("client.Rechnungen.|RechnungNr;R2;"))
            Assert.True(server.Enthaelt("client.Rechnungen.Positionen|ID;"))
            ' Contains rather than a prefix, because the row begins with its generated ID.
            Assert.Contains(server.Zeilen, Function(z) z.StartsWith("client.Rechnungen.Positionen|") And z.Contains("RechnungNr;R1;Text01;Pos|zwei;Langtext;;"))
            Assert.True(server.Enthaelt("client.Rechnungen.RichTextString|R1;Freiertext2;Kopf"))
            ' R1 yields exactly four rich-text lines, one per text field, including Freiertext2
            ' with "Kopf".
            Assert.Equal(4, server.Zeilen.Where(Function(z) z.StartsWith("client.Rechnungen.RichTextString|R1;")).Count())
            Assert.True(server.Enthaelt("client.Lieferscheine.|LieferscheinNr;L1;"))
            ' Sent documents are marked: R1 gets MobilStatus 1, L1 a MobilDatum, and unchecked R2
            ' keeps 0.
            Assert.Equal(1, CInt(Sql("SELECT MobilStatus FROM tbl_FA02_Rechnung WHERE RechnungNr = 'R1'")))
            Assert.NotEqual(DBNull.Value, Sql("SELECT MobilDatum FROM tbl_FA02_Lieferschein WHERE LieferscheinNr = 'L1'"))
            Assert.Equal(0, CInt(Sql("SELECT MobilStatus FROM tbl_FA02_Rechnung WHERE RechnungNr = 'R2'")))
            ' Because of that marking, a second click finds nothing left and both counts read 0.
            f.B_BelegeSenden.PerformClick()
            Assert.Contains("Rechnungen: Anzahl 0 wurden gesendet.", Liste(f))
            Assert.Contains("Lieferscheine: Anzahl 0 wurden gesendet.", Liste(f))
        Finally
            VerbindungSchliessen("")
        End Try
    End Sub

    <Fact>
    Public Sub ArtikelEmpfangen_EinfuegenAendernLeereWerteNull()
        Sql("DELETE FROM tbl_L2_Artikel")
        Sql("DELETE FROM tbl_L2_ArtikelMatchcode")
        Sql("DELETE FROM tbl_L2_ArtikelEAN")
        ' Article 1002 exists with description "alt" and weight 9.5; the receive must update it
        ' under the same ID.
        Sql("INSERT INTO tbl_L2_Artikel (Artikel_Nr, AdressenNrLieferant, Bezeichnung, Gewicht) VALUES ('1002', '70001', 'alt', 9.5)")
        Dim id As Object = Sql("SELECT ID FROM tbl_L2_Artikel")
        ' No Testserver here: the form connects to its own port, so the three articles come from
        ' the server that answers there.
        Dim f As frm_Hauptmaske = Hauptmaske()
        Try
            f.B_Verbinden.PerformClick()
            f.B_VerbindungPruefen.PerformClick()
            f.B_ArtikelEmpfangen.PerformClick()
            ' The button stays disabled while receiving and is enabled again when done; up to 30
            ' seconds are allowed instead of the default 15.
            Assert.False(f.B_ArtikelEmpfangen.Enabled)
            Assert.True(Warten(Function() f.B_ArtikelEmpfangen.Enabled, 30))
            Assert.StartsWith("Artikelanzahl empfangen: 3", File.ReadAllLines("Artikel.txt").Last())
            ' Three rows: the updated 1002 plus new ones such as 1001 and 2001.
            Assert.Equal(3, CInt(Sql("SELECT COUNT(*) FROM tbl_L2_Artikel")))
            Assert.Equal("Duebel 8 mm", Sql("SELECT Bezeichnung FROM tbl_L2_Artikel WHERE ID = @p0", id))
            ' An empty received value is stored as NULL, so the old weight 9.5 becomes NULL
            ' instead of 0.
            Assert.Equal(DBNull.Value, Sql("SELECT Gewicht FROM tbl_L2_Artikel WHERE ID = @p0", id))
            Assert.Equal(DBNull.Value, Sql("SELECT VK_Preis FROM tbl_L2_Artikel WHERE ID = @p0", id))
            Assert.Equal(4.9D, CDec(Sql("SELECT VK_Preis FROM tbl_L2_Artikel WHERE Artikel_Nr = '2001'")))
            Assert.Equal(False, Sql("SELECT Aktiv FROM tbl_L2_Artikel WHERE Artikel_Nr = '2001'"))
            Assert.Equal(#3/1/2026#, Sql("SELECT GueltigAb FROM tbl_L2_Artikel WHERE Artikel_Nr = '2001'"))
            ' Line breaks in the long text are restored as CRLF in the database.
            Assert.Equal("Sechskantschraube M6x40" & vbCrLf & "verzinkt, DIN 933", Sql("SELECT Langtext FROM tbl_L2_Artikel WHERE Artikel_Nr = '1001'"))
            For Each tabelle As String In {"tbl_L2_ArtikelMatchcode", "tbl_L2_ArtikelEAN"}
                ' The join shows that matchcode and EAN rows point to three existing articles;
                ' with three rows in all, each article has exactly one.
                Assert.Equal(3, CInt(Sql("SELECT COUNT(DISTINCT t.ID_Artikel) FROM " & tabelle & " t JOIN tbl_L2_Artikel a ON a.ID = t.ID_Artikel")))
                Assert.Equal(3, CInt(Sql("SELECT COUNT(*) FROM " & tabelle)))
            Next
        Finally
            VerbindungSchliessen("")
        End Try
    End Sub
End Class
