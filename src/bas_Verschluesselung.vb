''' <summary>
''' Encrypts and decrypts one text line with AES. The key is the SHA-256 hash of a key string, cut
''' to Staerke/8 bytes. Encrypt draws a fresh IV on each call, puts it before the ciphertext and
''' Base64-encodes both together. Decrypt takes the first 16 bytes back off as the IV, so both sides
''' need the same strength and key string.
''' </summary>
Module bas_Verschluesselung
    ' Zeilenverschlüsselung des Protokolls: AES mit der angegebenen Schlüssellänge, Schlüssel aus der
    ' Schlüsselzeichenkette abgeleitet, Zufalls-IV vor dem Geheimtext, alles als Base64 in einer Zeile.

    Private Function AesAnlegen(ByVal Staerke, ByVal Schluessel) As Aes
        Dim aesObjekt As Aes
        Dim hash() As Byte
        aesObjekt = Aes.Create()
        aesObjekt.KeySize = Staerke
        Using sha As SHA256 = SHA256.Create()
            hash = sha.ComputeHash(Encoding.UTF8.GetBytes(CStr(Schluessel)))
        End Using
        ' For Staerke 128 the 32-byte hash is cut to its first 16 bytes; for 256 it stays whole.
        ReDim Preserve hash(Staerke \ 8 - 1)
        aesObjekt.Key = hash
        Return aesObjekt
    End Function

    Function Encrypt(ByVal Staerke, ByVal Text, ByVal Schluessel) As String
        Dim klar() As Byte
        Dim geheim() As Byte
        klar = Encoding.UTF8.GetBytes(CStr(Text))
        Using aesObjekt As Aes = AesAnlegen(Staerke, Schluessel)
            aesObjekt.GenerateIV()
            Using enc As ICryptoTransform = aesObjekt.CreateEncryptor()
                ' The default PKCS7 padding turns 5 bytes of text into one 16-byte block, so the
                ' Base64 line then carries 32 bytes with the IV.
                geheim = enc.TransformFinalBlock(klar, 0, klar.Length)
            End Using
            Return Convert.ToBase64String(aesObjekt.IV.Concat(geheim).ToArray())
        End Using
    End Function

    Function Decrypt(ByVal Staerke, ByVal Text, ByVal Schluessel) As String
        Dim daten() As Byte
        Dim klar() As Byte
        daten = Convert.FromBase64String(CStr(Text))
        Using aesObjekt As Aes = AesAnlegen(Staerke, Schluessel)
            aesObjekt.IV = daten.Take(16).ToArray()
            Using dec As ICryptoTransform = aesObjekt.CreateDecryptor()
                klar = dec.TransformFinalBlock(daten, 16, daten.Length - 16)
            End Using
        End Using
        Return Encoding.UTF8.GetString(klar)
    End Function
End Module
