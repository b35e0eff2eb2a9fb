// Stand-in for SecureBlackbox (not to be had): SBMIME (building and parsing MIME messages with
// attachments), real work done by MimeKit.
using System;
using System.IO;
using System.Linq;
using MimeKit;

namespace SBMIME
{
    [Flags]
    public enum TSBMIMEOptions { moNone = 0, moNoDecode = 1, moLenient = 2 }

    public class TElMessage : IDisposable
    {
        internal MimeMessage msg;

        public TElMessage() { }

        /// <summary>A new message; Name goes into its X-Mailer header.</summary>
        public TElMessage(bool Init, string Name)
        {
            msg = new MimeMessage();
            msg.Headers.Add("X-Mailer", Name ?? "");
            msg.Body = new Multipart("mixed");
        }

        /// <summary>Attaches Size bytes of Data (base64) and returns the new part.</summary>
        public TElMessagePart AttachData(string ContentType, string FileName, Stream Data, long Size, bool Flag)
        {
            if (msg == null) msg = new TElMessage(true, "").msg;
            var buf = new MemoryStream();
            var tmp = new byte[81920]; long left = Size; int r;
            while (left > 0 && (r = Data.Read(tmp, 0, (int)Math.Min(tmp.Length, left))) > 0) { buf.Write(tmp, 0, r); left -= r; }
            buf.Position = 0;
            var part = new MimePart(MimeKit.ContentType.Parse(ContentType))
            {
                Content = new MimeContent(buf),
                ContentDisposition = new ContentDisposition(ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
                FileName = FileName,
            };
            ((Multipart)msg.Body).Add(part);
            return new TElMessagePart(part, this);
        }

        /// <summary>Parses a MIME message from Source. 0 means success.</summary>
        public int ParseMessage(Stream Source, string S1, string S2, TSBMIMEOptions Options, bool Flag, bool p6 = false, bool p7 = false)
        {
            // Only Source is used: the two strings, Options and the flags are ignored, so MimeKit
            // always parses with its defaults, whereas the library applies such options while
            // parsing.
            try { msg = MimeMessage.Load(Source); return 0; }
            catch (Exception) { return 1; }
        }

        public int AttachmentsCount => msg == null ? 0 : msg.Attachments.Count();

        public SBX509.IndexedList<TElMessagePart> Attachments =>
            new SBX509.IndexedList<TElMessagePart>(i => new TElMessagePart(msg.Attachments.ElementAt(i), this), () => AttachmentsCount);

        public void Dispose() { }
    }

    public class TElMessagePart : IDisposable
    {
        readonly MimeEntity entity;
        readonly TElMessage owner;
        internal TElMessagePart(MimeEntity e, TElMessage m) { entity = e; owner = m; }

        /// <summary>Writes the whole message holding this part. 0 means success.</summary>
        public int Assemble(Stream Dest)
        {
            try
            {
                if (owner?.msg != null) owner.msg.WriteTo(Dest); else entity.WriteTo(Dest);
                return 0;
            }
            catch (Exception) { return 1; }
        }

        byte[] Decoded()
        {
            if (!(entity is MimePart p) || p.Content == null) return new byte[0];
            var ms = new MemoryStream(); p.Content.DecodeTo(ms); return ms.ToArray();
        }

        /// <summary>The decoded body of the part. 0 means success.</summary>
        public int GetData(ref byte[] Data, ref int Size)
        {
            try { Data = Decoded(); Size = Data.Length; return 0; }
            catch (Exception) { return 1; }
        }

        public string FileName => (entity as MimePart)?.FileName ?? entity.ContentDisposition?.FileName ?? "";
        public long DataSize => Decoded().Length;
        public string ContentType => entity.ContentType.MediaType;
        public string ContentSubtype => entity.ContentType.MediaSubtype;
        public string ContentTransferEncoding => entity.Headers[HeaderId.ContentTransferEncoding] ?? "";
        public void Dispose() { }
    }
}
