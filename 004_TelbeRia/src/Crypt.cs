/*
 * A keyed byte cipher that rewrites bytes in place: the constructor resets the state to the key
 * length, then runs the key bytes through DoCrypt so that the key shapes lKey and iSalt. Each
 * later DoCrypt call continues from that state. Bytes 32..255 are remapped within 32..255, and
 * other bytes pass through unchanged.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace TelbeRia
{
    public class Crypt
    {
        public const int CR_ENCRYPT = 0;
        public const int CR_DECRYPT = 1;

        //making these long instead of int to match behavior of C++  
        //implementation made sure there was no integer overflow
        private long lKey;
        private long iSalt;
        public Crypt(char[] key)
        {
            byte[] bKey = new byte[key.Length];
            for (int i = 0; i < key.Length; i++)
            {
                // Only the low byte of each char is kept. bKey is scrambled and then discarded,
                // because only the state it leaves behind matters.
                bKey[i] = (byte) key[i];
            }
            DoCrypt(null, key.Length, CR_ENCRYPT);
            DoCrypt(bKey, key.Length, CR_ENCRYPT);
        }

        private long mod224(long val)
        {
            // Larger steps come first so that big values shrink quickly. The result is always in
            // 0..223.
            for (; val >= 22400; val -= 22400);
            for (; val >= 2240; val -= 2240);
            for (; val >= 224; val -= 224);
            for (; val < 0; val += 224);
            return (val);
        }

        public void DoCrypt(byte[] bptr, long len, long decrypt)
        {
            if (bptr == null)                   // reset variables
            {
                lKey = len;
                iSalt = len;
                return;
            }

            long x;

            long iCount = 0;
            for (; len-- > 0; )
            {
                x = bptr[iCount];
                if (x >= 32 && x <= 255) 
                {
                    // This keeps lKey under 2^29, so it stays non-negative and lKey % 224 is in
                    // 0..223.
                    lKey &= 536870911;

                    //special check for long overflow in C++
                    if ((lKey & 268435456) == 268435456)
                    {
                        lKey ^= 4235265;
                    }

                    // Applying this twice with the same lKey returns the original byte, because k
                    // - (k - (b-32)) = b-32 mod 224.
                    x = mod224(lKey % 224 - (x - 32)) + 32;
                    if (++iSalt >= 20857) iSalt = 0;
                    lKey += lKey + x + bptr[iCount] + iSalt;
                    // Both modes add the plaintext byte, so decryption evolves lKey exactly as
                    // encryption did.
                    if (decrypt == CR_DECRYPT)
                        lKey += x;
                    else
                        lKey += bptr[iCount];
                }
                bptr[iCount] = (byte)x;
                iCount++;
            }
        }
    }
}
