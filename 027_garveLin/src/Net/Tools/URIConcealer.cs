/*
 * Turns a URI into a time-limited string and back again. encode writes a marker, then a
 * 12-character header holding the salted expiry second, then the URI's UTF-8 bytes XOR-ed with an
 * 8-byte key derived from that expiry, all in base64url. decode splits at the first marker, checks
 * the header's last byte and the expiry, rebuilds the same key and restores the text. Both sides
 * must share the salt, the base date and the machine's byte order.
 */
using System;
using mimevel.common.Exceptions;

namespace garveLin.Net.Tools
{
    public class URIConcealer
    {
        private static string encodedStringStartMarker = "~";
        private static long saltValue = 6814420357937613209L;
        private static DateTime baseExpireTimer = new DateTime(2000, 1, 1, 0, 0, 0);

        public static string encode(string uri, int ttlInSeconds)
        {
            string ret = uri;
            ret = encodedStringStartMarker;

            DateTime compareTo = DateTime.Now;
            TimeSpan diff = compareTo.Subtract(baseExpireTimer);

            // This counts seconds since the base date plus the lifetime; for example, 1000 s past
            // the base with a ttl of 60 gives 1060.
            long targetStamp = (long)diff.TotalMilliseconds / 1000 + ttlInSeconds;

            byte[] saveHeadbytes = BitConverter.GetBytes(targetStamp + saltValue);

            // Nine bytes encode to exactly 12 base64 characters, which is where decode cuts.
            byte[] headerbyte = new byte[9];
            Array.Copy(saveHeadbytes, 0, headerbyte, 0, 8);
            headerbyte[8] = 0x7f; //this indicates that this uri is modified

            ret += EncodeBase64url(headerbyte);

            byte[] xorbasekeybytes = BitConverter.GetBytes((targetStamp - saltValue) / 2);

            //modify the payload
            byte[] payload = System.Text.Encoding.UTF8.GetBytes(uri);
            for (int i = 0; i < payload.Length; i++)
            {
                // Key bytes repeat every 8 positions, so payload byte 9 uses key byte 1.
                payload[i] = (byte)(payload[i] ^ xorbasekeybytes[i % 8]);
            }
            ret += EncodeBase64url(payload);

            return ret;
        }

		private static string EncodeBase64url(byte[] bytes)
        {
            // Only + and / are swapped, and any trailing = padding stays.
            return Convert.ToBase64String(bytes).Replace("+", "-").Replace("/", "_");
        }

        public static string decode(string uri)
        {
            int indexOfEncodedStringStartMarker = uri.IndexOf(encodedStringStartMarker);
            // Without a marker the input is returned unchanged, and any text before the marker is
            // kept as a plain prefix.
            if (indexOfEncodedStringStartMarker != -1) //was it encoded
            {
                string unencodedpart = uri.Substring(0, indexOfEncodedStringStartMarker);
                string encodedpart = uri.Substring(indexOfEncodedStringStartMarker + 1).Replace("-", "+").Replace("_", "/");

                byte[] headbytes = Convert.FromBase64String(encodedpart.Substring(0, 12)); // because of pading in base64 FQGN8zMTRJWAOE2D== only 9 Bytes are encoded
                byte[] payload = Convert.FromBase64String(encodedpart.Substring(12));

                if (headbytes[8] != 127) //we need something to validate this uri as an encoded one
                {
                    throw new MimevelException("error 101: probably not an encoded uri or tainted");
                }

                headbytes[8] = 0; //and remove it for getting a valid long

                long theStamp = BitConverter.ToInt64(headbytes, 0);
                theStamp -= saltValue;

                // With a stored value of 1060, decoding throws once the clock passes the base date
                // plus 1060 seconds.
                if (baseExpireTimer.AddMilliseconds(theStamp * 1000) < DateTime.Now)
                {
                    throw new MimevelException("error 103: Link expired");
                }

                byte[] decodedpayload = new byte[payload.Length];

                byte[] xorbasekeybytes = BitConverter.GetBytes((theStamp - saltValue) / 2);

                for (int i = 0; i < decodedpayload.Length; i++)
                {
                    decodedpayload[i] = (byte)(payload[i] ^ xorbasekeybytes[i % 8]);
                }

                uri = unencodedpart + System.Text.Encoding.UTF8.GetString(decodedpayload);
            }
            return uri;
        }
    }
}
