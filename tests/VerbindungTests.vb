''' <summary>
''' Covers the connection lifecycle: connecting, the license answer, the connection check, logout by
''' the client or the server, a server dropping the connection, and files pushed by the server.
''' Verbunden starts a fresh form on the Testserver's port and returns once the login line has
''' arrived; DatenTests builds on it too. Button states are checked after each step.
''' </summary>
Public Class VerbindungTests

    ' Hauptfenster, das mit "verbinden" am Testserver angemeldet ist.
    Friend Shared Function Verbunden(ByVal server As Testserver) As frm_Hauptmaske
        Dim f As frm_Hauptmaske = Hauptmaske()
        f.T_Port.Text = server.Port
        f.B_Verbinden.PerformClick()
        ' The license login line is what the client sends when it connects.
        Assert.True(Warten(Function() server.Enthaelt("client.Anmeldung.Lizenz.|")))
        Return f
    End Function

    <Fact>
    Public Sub Verbinden_ServerZeilenInLogUndListe_LizenzAbgelehnt()
        ' No Testserver: the form uses its own port, and the answer "1.2.08" must reach both the
        ' list and log.txt.
        Dim f As frm_Hauptmaske = Hauptmaske()
        Try
            f.B_Verbinden.PerformClick()
            Assert.False(f.B_Verbinden.Enabled)
            Assert.True(Warten(Function() Liste(f).Contains("1.2.08")))
            Assert.Contains("1.2.08", Log())
            ' The last list line mentioning the license contains its number; the license is
            ' refused, so the timer and data buttons stay off.
            Assert.Contains(f.T_Lizenz.Text, Liste(f).Split(CChar(vbLf)).Last(Function(z) z.Contains("Lizenz")))
            Assert.False(f.Timer1.Enabled)
            Assert.False(f.B_AdressenSenden.Enabled)
            Assert.False(f.B_BelegeSenden.Enabled)
            Assert.False(f.B_ArtikelEmpfangen.Enabled)
        Finally
            VerbindungSchliessen("")
        End Try
    End Sub

    <Fact>
    Public Sub Verbinden_OhneServer_Fehler()
        ' The port is free and then released, so nobody listens there; the error shows at once and
        ' Verbinden is enabled again.
        Dim frei As New TcpListener(IPAddress.Loopback, 0)
        frei.Start()
        Dim f As frm_Hauptmaske = Hauptmaske()
        f.T_Port.Text = CStr(CType(frei.LocalEndpoint, IPEndPoint).Port)
        frei.Stop()
        f.B_Verbinden.PerformClick()
        Assert.Contains("Fehler beim Verbinden", Liste(f))
        Assert.True(f.B_Verbinden.Enabled)
    End Sub

    <Fact>
    Public Sub VerbindungPruefen_VerbundenUndNicht()
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Verbunden(server)
        f.B_VerbindungPruefen.PerformClick()
        Assert.Equal("Verbindung OK", f.ListBox1.Items(f.ListBox1.Items.Count - 1))
        Assert.True(f.B_AdressenSenden.Enabled And f.B_BelegeSenden.Enabled And f.B_ArtikelEmpfangen.Enabled And f.B_Abmelden.Enabled)
        Assert.False(f.B_Verbinden.Enabled)
        VerbindungSchliessen("")
        ' After closing, the same check reports "keine Verbindung" and reverses every button
        ' state.
        f.B_VerbindungPruefen.PerformClick()
        Assert.Equal("keine Verbindung", f.ListBox1.Items(f.ListBox1.Items.Count - 1))
        Assert.False(f.B_AdressenSenden.Enabled Or f.B_BelegeSenden.Enabled Or f.B_ArtikelEmpfangen.Enabled Or f.B_Abmelden.Enabled)
        Assert.True(f.B_Verbinden.Enabled)
    End Sub

    <Fact>
    Public Sub Trennen_SendetAbmeldungUndSetztKnoepfeZurueck()
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Verbunden(server)
        f.B_Abmelden.PerformClick()
        ' Logging out sends the logout line and then closes, which the server sees as end of
        ' stream.
        Assert.True(Warten(Function() server.Enthaelt("client.Abmeldung.|Abmeldung: ")))
        Assert.True(Warten(Function() server.Geschlossen))
        Assert.True(f.B_Verbinden.Enabled)
        Assert.False(f.B_Abmelden.Enabled)
        ' Das Schließen des Fensters meldet noch einmal ab.
        VerbindungSchliessen("Abmeldung")
        Assert.Equal("Verbindung war schon geschlossen.", f.ListBox1.Items(f.ListBox1.Items.Count - 1))
    End Sub

    <Fact>
    Public Sub DateiVomServer_NurInDenProgrammordner()
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Verbunden(server)
        Dim draussen As String = Path.Combine(Path.GetDirectoryName(Ordner), "draussen.txt")
        File.Delete(Path.Combine(Ordner, "geschoben.txt"))
        File.Delete(draussen)
        File.Delete(Path.Combine(Ordner, "zuletzt.txt"))
        Try
            ' Eine Zeile, die sich nicht verarbeiten lässt, beendet den Empfang nicht.
            server.Senden("client.file.kein Base64")
            For Each name As String In {"geschoben.txt", "../draussen.txt", "zuletzt.txt"}
                ' Each file is announced as name;length followed by a content line; "../" must not
                ' write outside Ordner.
                server.Senden("client.info." & name & ";5")
                server.Senden("client.file." & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Hallo")))
            Next
            ' zuletzt.txt comes last, so once it exists the earlier pairs have been handled.
            Assert.True(Warten(Function() File.Exists(Path.Combine(Ordner, "zuletzt.txt"))))
            Assert.Equal("Hallo", File.ReadAllText(Path.Combine(Ordner, "geschoben.txt")))
            Assert.False(File.Exists(draussen))
        Finally
            VerbindungSchliessen("")
        End Try
    End Sub

    <Fact>
    Public Sub AbmeldungDurchDenServer_SchliesstDieVerbindung()
        Dim server As New Testserver
        Dim f As frm_Hauptmaske = Verbunden(server)
        ' A server-side logout makes the client close and log the server's text.
        server.Senden("client.Abmeldung.Server.|Server wird gewartet")
        Assert.True(Warten(Function() server.Geschlossen))
        Assert.Contains("Server wird gewartet", Log())
        Assert.True(Warten(Function() Liste(f).Contains("Server wird gewartet")))
        Assert.True(Warten(Function() VerbindungPruefen("False") <> "OK"))
        f.B_VerbindungPruefen.PerformClick()
        Assert.Equal("keine Verbindung", f.ListBox1.Items(f.ListBox1.Items.Count - 1))
        ' Schließt der Server ohne Abmeldung, zeigt die Maske es selbst.
        server = New Testserver
        f = Verbunden(server)
        f.B_VerbindungPruefen.PerformClick()
        ' The server closes without a logout; the form notices by itself and re-enables Verbinden.
        server.Trennen()
        Assert.True(Warten(Function() f.B_Verbinden.Enabled))
        Assert.Equal("keine Verbindung", f.ListBox1.Items(f.ListBox1.Items.Count - 1))
        Assert.False(f.B_AdressenSenden.Enabled Or f.B_Abmelden.Enabled)
    End Sub

    <Fact>
    Public Sub LizenzOK_GibtDieDatenknoepfeFrei()
        Dim f As frm_Hauptmaske = Hauptmaske()
        Assert.False(f.B_AdressenSenden.Enabled)
        SchreibenDatei("Lizenzüberprüfung: OK")
        ' A log line "Lizenzüberprüfung: OK" enables the three data buttons but not
        ' B_BerichteEmpfangen.
        LesenDatei()
        Assert.True(f.B_AdressenSenden.Enabled And f.B_BelegeSenden.Enabled And f.B_ArtikelEmpfangen.Enabled)
        Assert.False(f.B_BerichteEmpfangen.Enabled)
        ' Auch als erste Zeile des Protokolls.
        f = Hauptmaske()
        ' The same holds when that line is the first line of the log.
        File.WriteAllText("log.txt", "Lizenzüberprüfung: OK" & vbCrLf)
        LesenDatei()
        Assert.True(f.B_AdressenSenden.Enabled)
    End Sub
End Class
