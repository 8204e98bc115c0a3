using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.IO;
using System.Text;

namespace TelbeRia
{
    public class _Default : System.Web.UI.Page
    {
        private string m_sSign;
        private string m_sPass;
        private string m_sItem;
        private string m_sTickerPath;
        private char dirSep;

        protected void Page_Load(object sender, EventArgs e)
        {
            dirSep = Path.DirectorySeparatorChar;

            m_sPass = this.Request.Params["pass"];
            m_sItem = this.Request.Params["item"];
            m_sTickerPath = System.Configuration.ConfigurationManager.AppSettings["tickerPath"];

            CheckTickerPath();
            CheckItemSpecified();
            CheckPasswordSpecified();

            //set the content type based on the item (teh first part of the url) 
            //for now assume something wrong when in doubt
            bool bJpeg = false;
            string sItem = m_sItem.ToLower();
            if (sItem.EndsWith("xml"))
            {
                this.Response.ContentType = "text/xml";
            }
            else if (sItem.EndsWith("jpg") || sItem.EndsWith("jpeg"))
            {
                //get the last part of the url item
                string sFilename = m_sItem.Substring(m_sItem.LastIndexOf("/") + 1);
                this.Response.ContentType = "image/jpeg";
                this.Response.AddHeader("Content-disposition", "inline;filename=" + sFilename);
                bJpeg = true;
            }

            //parse out signature and verify there is a dir by that name
            int nSlash = m_sItem.IndexOf("/");
            m_sSign = nSlash < 0 ? "" : m_sItem.Substring(0, nSlash);
            CheckSignature();

            //get the auth file and canonical name to verify the password
            string sFile = m_sItem.Substring(m_sItem.IndexOf("/") + 1);
            string sAuthFile;
            string sCo;
            if (sFile == System.Configuration.ConfigurationManager.AppSettings["userXmlFile"])
            {
                //we are loading the user file (<tickerPath>/<signature>/user.xml) so just use teh request file path
                sAuthFile = m_sItem;
            }
            else
            {
                //it is not the user file, so get the file and see if there is a canonical folder by the same name
                sCo = sFile.Split('/')[0];
                if (!Directory.Exists(m_sTickerPath + dirSep + m_sSign + dirSep + sCo))
                {
                    SendError("Query", "Specified company does not exist");
                }
                //now contruct the canonical folders company xml file
                sAuthFile = m_sSign + dirSep + sCo + dirSep + System.Configuration.ConfigurationManager.AppSettings["companyXmlFile"];
            }

            //make sure the auth file exists
            if (!File.Exists(m_sTickerPath + dirSep + sAuthFile))
            {
                SendError("Configuration", "Specified company does not have a password xml file");
            }

            //make sure the password provided is correct
            if (!NewPasswordCorrect(m_sPass, sAuthFile) && !PasswordCorrect(m_sPass, sAuthFile))
            {
                SendError("Query", "Incorrect password");
            }

            //see if file exists, send it if it does
            if (!File.Exists(m_sTickerPath + dirSep + m_sItem))
            {
                //if it is jpeg file (for now we only know how to support jpegs) look for
                //configured jpeg to send instead of an error message
                if (bJpeg)
                {
                    //they specified a jpeg that doesn't exist so try to give them something back
                    //start by looking for an alternate missing image to return it
                    string sImageFile = System.Configuration.ConfigurationManager.AppSettings["imageMissingImage"];

                    //if they do not set this configuration, assume it is in the same dir
                    if (sImageFile == null || !File.Exists(sImageFile))
                    {
                        sImageFile = "Image_missing_coin.jpg";
                    }

                    //send this image instead
                    this.Response.Clear();
                    this.Response.ClearHeaders();

                    //use a redirect (do not want interaction with firsefox which modifies code in real image stream) just send image
                    this.Response.Redirect(sImageFile);
                    this.Response.End();
                }
                else
                {
                    SendError("Query", "Item does not exist");
                }
            }

            //item exists, send the file to client
            Response.TransmitFile(m_sTickerPath + dirSep + m_sItem);
            Response.End();
        }

        protected void CheckTickerPath()
        {
            if (m_sTickerPath == null || m_sTickerPath == "")
            {
                SendError("Configuration", "No tickerPath set");
            }
            if (!Directory.Exists(m_sTickerPath))
            {
                SendError("Configuration", "tickerPath does not exist (" + m_sTickerPath + ")");
            }
        }

        protected void CheckSignature()
        {
            //make sure there is a signature
            if (m_sSign == null || m_sSign == "")
            {
                SendError("Query", "Incorrect item path, couldn't parse signature");
            }
            //make sure there is a dir for that signature
            if (!Directory.Exists(m_sTickerPath + "\\" + m_sSign))
            {
                SendError("Query", "Signature does not have a ticker folder configured");
            }
        }

        protected void CheckItemSpecified()
        {
            //make sure they specified something to get
            if (m_sItem == null || m_sItem == "")
            {
                SendError("Query", "You need to specify what item to get");
            }
            //verify somone isn't trying to hack it
            if (m_sItem.Contains(".."))
            {
                SendError("Query", "Item cannot contain '..'");
            }
        }

        protected void CheckPasswordSpecified()
        {
            //make sure password is provided
            if (m_sPass == null || m_sPass == "")
            {
                SendError("Query", "No password specified");
            }
        }

        protected bool NewPasswordCorrect(string sPass, string sXmlFile)
        {
            //open temp xml file in tickerPath
            XmlTextReader reader = new XmlTextReader(m_sTickerPath + dirSep + sXmlFile);
            reader.XmlResolver = null;
                
            //get key and encrypted password
            reader.ReadToFollowing("key");
            string sKey = reader.ReadString();
            reader.ReadToFollowing("password");
            string sEnc = reader.ReadString();
            reader.Close();

            //is this correct?
            string sNewEnc = CryptStringEx(sPass, sKey, 0);
            if (sNewEnc.CompareTo(sEnc) == 0)
            {
                return true;
            }
            return false;
        }
        protected bool PasswordCorrect(string sPass , string sXmlFile)
        {
            //open temp xml file in tickerPath
            XmlTextReader reader = new XmlTextReader(m_sTickerPath + dirSep + sXmlFile);
            reader.XmlResolver = null;
                
            //get encrypted password
            reader.ReadToFollowing("passwd");
            string sEncr = reader.ReadString();
            reader.Close();

            //is this correct?
            if (CryptString(sPass, 205, 0) == sEncr)
            {
                return true;
            }
            return false;
        }

        protected void SendError(string sType, string sError)
        { 
            //clear it out first (nobody needs to know what file we were going to save it to)
            this.Response.Clear();

            //switch output to text/xml
            this.Response.ContentType = "text/xml";

            XmlTextWriter writer = new XmlTextWriter(this.Response.Output);
            writer.WriteStartDocument();
            writer.WriteStartElement("TelbeRiaError");
            writer.WriteElementString("Type", sType);
            writer.WriteElementString("Error", sError);
            writer.WriteEndElement();
            writer.WriteEndDocument();
            this.Response.End();
        }
        protected string CryptStringEx(string str, string sKey, int nFlags)
        {
            //prefix the key
            String newKey = "PBS" + sKey;

            Crypt crypt = new Crypt(newKey.ToCharArray());

            //pad to a fixed length
            str = str.PadRight(20);

            //push it in a byte array
            System.Text.Encoding winEnc = System.Text.Encoding.GetEncoding("iso-8859-1");
            byte[] aBytes = winEnc.GetBytes(str);
            int nLen = aBytes.Length;
            crypt.DoCrypt(aBytes, nLen, Crypt.CR_ENCRYPT);

            //encrypt multiple times if there is more than 1 character
            if (nLen > 1)
            {
                //reverse contents of string
                byte byTmp;
                for (int i = 0; i < nLen / 2; i++)
                {
                    byTmp = aBytes[nLen - i - 1];
                    aBytes[nLen - i - 1] = aBytes[i];
                    aBytes[i] = byTmp;
                }

                //crypt the byte array again
                crypt = new Crypt(newKey.ToCharArray());
                crypt.DoCrypt(aBytes, nLen, Crypt.CR_ENCRYPT);
            }

            //push the byte array into a string
            return winEnc.GetString(aBytes);
        }

        protected string CryptString(string str, int nKey, int nFlags)
        { 
            //change the encoding to iso-8859-1
            Encoding unicode = System.Text.Encoding.Unicode;
            Encoding winEnc = System.Text.Encoding.GetEncoding("iso-8859-1");
            byte[] aInput = Encoding.Convert(unicode, winEnc, unicode.GetBytes(str));

            //create offset array
	        byte[] aOffsetArray = {1, 5, 3, 86, 35, 10, 44, 97, 2, 55, 77, 49, 12, 74, 2, 84, 99, 3, 92, 31, 73,32, 11, 65, 53, 27};

            //calculate start index in offset array
            int nIndex = aOffsetArray[nKey % aOffsetArray.Length];

            // iterate over the string to change its contents
            int i;
            byte[] aOutput = new byte[aInput.Length];
            for (i=0; i<aInput.Length; i++)
            { 
                //increment index
	            nIndex = (nIndex + 1) % aOffsetArray.Length;

	            //modify character and store it in output buffer
	            if ((nFlags & 1) == 1)
                {
                    aOutput[i] = (byte)(aInput[i] - aOffsetArray[nIndex]);
                    
                }
	            else
                {
		            aOutput[i] = (byte)(aInput[i] + aOffsetArray[nIndex]);
                }
            }

            //return output buffer
            return winEnc.GetString(aOutput);
        }
    }
}
