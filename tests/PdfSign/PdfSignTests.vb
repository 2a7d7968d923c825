Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Xunit

''' <summary>D1: PdfSign.PDF.SignHashed signs a PDF with a certificate and its key.</summary>
Public Class PdfSignTests

    <Fact>
    Public Sub SignHashed_PodepsanePdfNeseDuvodMistoAPodpisBajtu()
        ' A fresh GUID-named temporary folder keeps concurrent runs apart; the Finally block
        ' deletes it with everything in it, even when an assertion fails.
        Dim Slozka As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Slozka)
        Try
            ' The unsigned input and the signed output are separate files, because SignHashed
            ' reads one stream and writes the other path.
            Dim Zdroj As String = Path.Combine(Slozka, "smlouva_.pdf")
            Dim Cil As String = Path.Combine(Slozka, "smlouva.pdf")
            ' Disposing the stream at End Using flushes the one-page A4 PDF to disk before it is
            ' reopened for signing.
            Using Vystup As New FileStream(Zdroj, FileMode.Create)
                Dim Dokument As New Document(PageSize.A4)
                PdfWriter.GetInstance(Dokument, Vystup)
                Dokument.Open()
                Dokument.Add(New Paragraph("Smlouva o ubytovani"))
                Dokument.Close()
            End Using

            Using Certifikat As X509Certificate2 = VytvorCertifikat()
                Using fs As New FileStream(Zdroj, FileMode.Open, FileAccess.Read)
                    PdfSign.PDF.SignHashed(fs, Cil, Certifikat, "Podpis smlouvy", "Praha", False)
                End Using
            End Using

            ' The reader stays open only long enough to copy the signature dictionary entries;
            ' /ByteRange is taken as a PdfArray before Close.
            Dim Reader As New PdfReader(Cil)
            Dim Pole As AcroFields = Reader.AcroFields
            Dim Jmena = Pole.GetSignatureNames()
            ' Exactly one signature field is expected, so Jmena(0) below is the signature that was
            ' just added.
            Assert.Equal(1, Jmena.Count)
            Dim Podpis As PdfDictionary = Pole.GetSignatureDictionary(CStr(Jmena(0)))
            Assert.Equal("Podpis smlouvy", Podpis.GetAsString(PdfName.Reason).ToUnicodeString())
            Assert.Equal("Praha", Podpis.GetAsString(PdfName.Location).ToUnicodeString())
            Assert.Equal(PdfName.AdbePkcs7Detached, Podpis.GetAsName(PdfName.Subfilter))
            Dim Rozsah As PdfArray = Podpis.GetAsArray(PdfName.Byterange)
            Reader.Close()

            ' The detached PKCS#7 container in the gap of /ByteRange signs the bytes of /ByteRange with SHA-256.
            Dim Bajty As Byte() = File.ReadAllBytes(Cil)
            ' /ByteRange holds four integers: start and length of the first signed span, then
            ' start and length of the second.
            Dim R As Integer() = Enumerable.Range(0, 4).Select(Function(i) Rozsah.GetAsNumber(i).IntValue).ToArray()
            Dim Podepsane As Byte() = Bajty.Skip(R(0)).Take(R(1)).Concat(Bajty.Skip(R(2)).Take(R(3))).ToArray()
            ' The gap between the spans holds "<hex>"; the +1 skips "<" and the −2 drops both
            ' brackets. For example, R = {0, 900, 9094, 500} leaves a gap of 8194 bytes, which is
            ' 8192 hex digits, or 4096 bytes.
            Dim Hex As String = Text.Encoding.ASCII.GetString(Bajty, R(0) + R(1) + 1, R(2) - R(0) - R(1) - 2)
            Dim Obsah As Byte() = Enumerable.Range(0, Hex.Length \ 2).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray()
            ' The content is supplied separately and marked detached (True), so the container
            ' signs Podepsane without embedding it.
            Dim Cms As New SignedCms(New ContentInfo(Podepsane), True)
            Cms.Decode(Obsah.Take(DelkaDer(Obsah)).ToArray())
            ' True checks only the signature value, not the certificate chain, which a self-signed
            ' test certificate would not pass.
            Cms.CheckSignature(True)
            Assert.Equal("2.16.840.1.101.3.4.2.1", Cms.SignerInfos(0).DigestAlgorithm.Value)
        Finally
            Directory.Delete(Slozka, True)
        End Try
    End Sub

    ''' <summary>
    ''' A self-signed certificate with its RSA key, made with BouncyCastle and handed over as
    ''' PKCS#12 (Mono lacks CertificateRequest).
    ''' </summary>
    Private Shared Function VytvorCertifikat() As X509Certificate2
        Dim Nahoda As New Org.BouncyCastle.Security.SecureRandom()
        Dim Generator As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        ' A 2048-bit RSA key pair is used both to self-sign the certificate and as the key PdfSign
        ' signs with.
        Generator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(Nahoda, 2048))
        Dim Klice = Generator.GenerateKeyPair()
        Dim Jmeno As New Org.BouncyCastle.Asn1.X509.X509Name("CN=ISKAM Test")
        Dim Tvurce As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        Tvurce.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        Tvurce.SetIssuerDN(Jmeno)
        Tvurce.SetSubjectDN(Jmeno)
        ' The validity window of one day either side of now keeps the certificate current whatever
        ' the clock's time of day.
        Tvurce.SetNotBefore(Date.UtcNow.AddDays(-1))
        Tvurce.SetNotAfter(Date.UtcNow.AddDays(1))
        Tvurce.SetPublicKey(Klice.Public)
        Dim Cert = Tvurce.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA", Klice.Private, Nahoda))
        Dim Uloziste = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
        Uloziste.SetKeyEntry("iskam", New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(Klice.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(Cert)})
        Using Pfx As New MemoryStream()
            ' The PKCS#12 password written here must match the one passed to X509Certificate2 on
            ' the next line.
            Uloziste.Save(Pfx, "iskam".ToCharArray(), Nahoda)
            Return New X509Certificate2(Pfx.ToArray(), "iskam", X509KeyStorageFlags.Exportable)
        End Using
    End Function

    ''' <summary>Length of the DER value at the start, so the zero padding after it is left out.</summary>
    Private Shared Function DelkaDer(ByVal Data As Byte()) As Integer
        ' This is the short form, where a second byte below 0x80 is itself the content length; 30
        ' 7F gives 2 + 127 = 129.
        If Data(1) < &H80 Then Return 2 + Data(1)
        ' This is the long form, where the low seven bits count the big-endian length bytes that
        ' follow; 30 82 05 A0 gives n = 2, length 1440 and a total of 1444.
        Dim n As Integer = Data(1) And &H7F
        Dim Delka As Integer = 0
        For i As Integer = 0 To n - 1
            Delka = Delka * 256 + Data(2 + i)
        Next
        Return 2 + n + Delka
    End Function
End Class
