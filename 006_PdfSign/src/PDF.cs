/*
 * Produces a signed copy of a PDF. SignHashed opens the source with iTextSharp, reserves a
 * signature field, and encrypts the output with AES-256 under a random owner password. It then
 * passes the bytes covered by the signature's byte range to SignMsg, which builds a detached CMS
 * container with the .NET Pkcs classes. SignHashed writes that container into the reserved space.
 * PreClose must run before RangeStream is read, and Close must come last.
 */
using System.Collections.Generic;
using System.IO; 
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.X509;


namespace PdfSign
{
    public static class PDF
    {
        public static void SignHashed(FileStream Source, string Target, X509Certificate2 Certificate, string Reason, string Location, bool AddVisibleSign)
        {   
            // Create the signature appearance
            X509CertificateParser cp = new X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate[] chain = new Org.BouncyCastle.X509.X509Certificate[] { cp.ReadCertificate(Certificate.RawData) };

            iTextSharp.text.pdf.PdfReader r = new iTextSharp.text.pdf.PdfReader(Source);
            // Passing '\0' keeps the source's PDF version, and FileMode.Create creates or
            // overwrites the target file.
            iTextSharp.text.pdf.PdfStamper signer =
                iTextSharp.text.pdf.PdfStamper.CreateSignature(r, new FileStream(Target, FileMode.Create), '\0');
            iTextSharp.text.pdf.PdfSignatureAppearance appearance = signer.SignatureAppearance;
            // A null user password lets the file open without one. The owner password is a fresh
            // GUID's 16 bytes that are never stored, and the permissions allow printing, copying
            // and screen readers.
            signer.SetEncryption(
                null,
                System.Guid.NewGuid().ToByteArray(),
                iTextSharp.text.pdf.PdfWriter.ALLOW_PRINTING | iTextSharp.text.pdf.PdfWriter.ALLOW_COPY | iTextSharp.text.pdf.PdfWriter.ALLOW_SCREENREADERS,
                iTextSharp.text.pdf.PdfWriter.ENCRYPTION_AES_256
                );

            // Coordinates are PDF points from the lower-left corner, so the box runs from x 400 to
            // 600 and y 20 to 80 on page 1. A null field name leaves naming to iTextSharp.
            if (AddVisibleSign)
                appearance.SetVisibleSignature(
                new iTextSharp.text.Rectangle(400, 20, 600, 80) // position
                , 1, null);
            appearance.SignDate = System.DateTime.Now;
            appearance.Reason = Reason;
            appearance.Location = Location;
            appearance.Acro6Layers = true;

            // The adbe.pkcs7.detached subfilter matches the detached container that SignMsg
            // returns.
            iTextSharp.text.pdf.PdfSignature dic =
            new iTextSharp.text.pdf.PdfSignature(iTextSharp.text.pdf.PdfName.AdobePpkms, iTextSharp.text.pdf.PdfName.AdbePkcs7Detached);
            dic.Date = new iTextSharp.text.pdf.PdfDate(appearance.SignDate);
            dic.Name = Certificate.SubjectName.Name;
            dic.Cert = Certificate.RawData;
            if (appearance.Reason != null)
                dic.Reason = appearance.Reason;
            if (appearance.Location != null)
                dic.Location = appearance.Location;
            appearance.CryptoDictionary = dic;
            int contentEstimated = 4000;
            System.util.NullValueDictionary<iTextSharp.text.pdf.PdfName, System.Int32> exc = new System.util.NullValueDictionary<iTextSharp.text.pdf.PdfName, System.Int32>();
            // Each byte of Contents is written as two hex digits plus the two angle brackets, so
            // 4000 bytes reserve 4000*2+2 = 8002 characters.
            exc[iTextSharp.text.pdf.PdfName.Contents] = (contentEstimated * 2) + 2;
            appearance.PreClose(exc);

            //
            // Step 1 
            // Sign the byte ranges (detached PKCS#7, SHA-256) 
            //
            MemoryStream signedBytes = new MemoryStream();
            // RangeStream yields the output without the reserved Contents gap; these are exactly
            // the bytes being signed.
            Stream data = appearance.RangeStream;
            int read = 0;
            byte[] buff = new byte[8192];
            while ((read = data.Read(buff, 0, 8192)) > 0)
            {
                signedBytes.Write(buff, 0, read);

            }
            byte[] pk = SignMsg(signedBytes.ToArray(), Certificate, true);

            //
            //  Step 2 
            //  Put the container into the prepared signature 
            // 
            byte[] outc = new byte[contentEstimated];
            iTextSharp.text.pdf.PdfDictionary dic3 = new iTextSharp.text.pdf.PdfDictionary();
            System.Array.Copy(pk, 0, outc, 0, pk.Length);
            dic3.Put(iTextSharp.text.pdf.PdfName.Contents, new iTextSharp.text.pdf.PdfString(outc).SetHexWriting(true));
            appearance.Close(dic3);
         }
        private static byte[] SignMsg(byte[] Message, X509Certificate2 SignerCertificate, bool Detached)
        {
            ContentInfo contentInfo = new ContentInfo(Message);
            SignedCms signedCms = new SignedCms(contentInfo, Detached);
            CmsSigner cmsSigner = new CmsSigner(SignerCertificate);
            cmsSigner.DigestAlgorithm = new Oid("2.16.840.1.101.3.4.2.1"); // SHA-256
            // Only the signer's certificate goes into the container, with no intermediate
            // certificates.
            cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly;            
            // Passing false for silent lets the platform prompt, for example for a PIN, if the
            // private key needs it.
            signedCms.ComputeSignature(cmsSigner, false); 

            return signedCms.Encode();

        }

    }
}
