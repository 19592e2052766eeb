''' <summary>
''' Checks the helper functions without any form: the Encrypt/Decrypt round trip, reading a value
''' after an ini header, SQLKennwort's character selection, and how MeldungConsole cuts the message
''' text.
''' </summary>
Public Class RegelnTests

    <Fact>
    Public Sub Verschluesselung_ZeileIstGeheimUndKommtZurueck()
        ' Umlauts check that non-ASCII text survives the round trip.
        Dim klar As String = "client.Anmeldung.Lizenz.|Lizenz 4711 äöü"
        Dim zeile As String = Encrypt(256, klar, "<ENCRYPTION_KEY>")
        Assert.DoesNotContain("Lizenz", zeile)
        Assert.DoesNotContain(vbLf, zeile)
        Assert.Equal(klar, Decrypt(256, zeile, "<ENCRYPTION_KEY>"))
        ' A different key must fail instead of returning garbage.
        Assert.ThrowsAny(Of Exception)(Function() Decrypt(256, zeile, "anderer Schlüssel"))
    End Sub

    <Fact>
    Public Sub IniAuslesen_WertNachDerKopfzeile()
        Dim pfad As String = Path.Combine(Path.GetTempPath(), "test.ini")
        File.WriteAllText(pfad, "[Port]" & vbCrLf & "5780" & vbCrLf & "[IPAdresse]" & vbCrLf & "127.0.0.1" & vbCrLf)
        Assert.Equal("127.0.0.1", IniAuslesen(pfad, "[IPAdresse]"))
        ' A missing header yields an empty string.
        Assert.Equal("", IniAuslesen(pfad, "[Kennwort]"))
        ' Die Datei ist nach dem Lesen wieder frei.
        File.WriteAllText(pfad, "")
    End Sub

    <Fact>
    Public Sub SQLKennwort_JedesSechsteZeichen()
        ' Characters 6, 12, 18 and 24 are S, y, n and c.
        Assert.Equal("Sync", SQLKennwort("abcdeSabcdeyabcdenabcdec"))
        Assert.Equal("", SQLKennwort("abcde"))
    End Sub

    <Fact>
    Public Sub MeldungConsole_TextNachDemErstenStrich()
        ' Everything after the first "|" is kept, including later bars; without a bar the whole
        ' text comes back.
        Assert.Equal("Text|mit Strich", MeldungConsole("client.Adressen.|Text|mit Strich"))
        Assert.Equal("ohne Strich", MeldungConsole("ohne Strich"))
    End Sub
End Class
