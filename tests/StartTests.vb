''' <summary>
''' Checks what the main form shows right after Load, using rows placed in the license and computer
''' tables beforehand.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_ZeigtLizenzKennungUndBenutzer()
        Sql("DELETE FROM tbl_S_ServiceBerechtigung01")
        Sql("INSERT INTO tbl_S_ServiceBerechtigung01 (Lizenznummer, MobilKennung) VALUES (@p0, @p1)", "L-4711", "M07")
        Sql("DELETE FROM tbl_S_Computer")
        Sql("INSERT INTO tbl_AD_Adressen (AdressenNr, AdressenArt, Name_Vorname) VALUES (900, 1, @p0)", "Erika Muster")
        ' The computer row for this machine is logged in and points to address 900, whose name
        ' fills T_NameAngemeldet.
        Sql("INSERT INTO tbl_S_Computer (ComputerName, Angemeldet, AdressenNr) VALUES (@p0, 1, 900)", Environment.MachineName)
        Try
            Dim f As frm_Hauptmaske = Hauptmaske()
            Assert.Equal("L-4711", f.T_Lizenz.Text)
            Assert.Equal("M07", f.T_MobilKennung.Text)
            Assert.Equal("Erika Muster", f.T_NameAngemeldet.Text)
            ' Without a server the port field shows its default, and the list holds only "keine
            ' Verbindung".
            Assert.Equal("5780", f.T_Port.Text)
            Assert.Equal("keine Verbindung", Liste(f))
        Finally
            ' Only address 900 is removed; the other tables are emptied at the start of each test.
            Sql("DELETE FROM tbl_AD_Adressen WHERE AdressenNr = 900")
        End Try
    End Sub

    <Fact>
    Public Sub Start_LizenzOhneNummerLaesstFelderLeer()
        Sql("DELETE FROM tbl_S_ServiceBerechtigung01")
        ' A license row without a number leaves both fields empty, including the mobile identifier
        ' that is present.
        Sql("INSERT INTO tbl_S_ServiceBerechtigung01 (Lizenznummer, MobilKennung) VALUES (NULL, @p0)", "M07")
        Dim f As frm_Hauptmaske = Hauptmaske()
        Assert.Equal("", f.T_Lizenz.Text)
        Assert.Equal("", f.T_MobilKennung.Text)
    End Sub
End Class
