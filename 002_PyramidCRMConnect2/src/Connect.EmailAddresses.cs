/*
 * Collects the SMTP email addresses tied to a dynamic Outlook item, chosen by its numeric Class.
 * For mail and post items it takes the sender's address, or for mail in the sent folder the first
 * recipient's, as decided by IsInSentMailFolder. It then expands the matching address entry
 * through Exchange into its primary and proxy SMTP addresses. Contacts give their SMTP-typed email
 * fields, and notes or any other class give an empty list.
 */
namespace PyramidCRMConnect2
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using Extensibility;
    using Microsoft.Office.Core;

    public partial class Connect : IDTExtensibility2, IRibbonExtensibility
    {
        private List<string> GetEmailAddresses(dynamic item)
        {
            List<string> emails = new List<string>();
            switch ((int)item.Class)
            {
                // 43 (Microsoft Outlook Mail Item)
                // 45 (Microsoft Outlook Post Item)
                case 43:
                case 45:
                    dynamic addressEntry = null;

                    // The condition is true for every post item (45), even in the sent folder, so
                    // posts always take the sender branch.
                    if (!IsInSentMailFolder(item) || item.Class == 45)
                    {
                        if (item.SenderEmailType.ToUpper() == "SMTP")
                        {
                            emails.Add(item.SenderEmailAddress);
                        }

                        if (item.Class == 43)
                        {
                            addressEntry = item.Sender;
                        }
                        else
                        {
                            // Post items get no address entry, so only mail items go on to the
                            // Exchange expansion below.
                            addressEntry = null;
                        }
                    }
                    else
                    {
                        dynamic recipients = item.Recipients;
                        dynamic recipient;

                        if (recipients != null && recipients.Count > 0)
                        {
                            // Get first recipient
                            recipient = recipients[1];
                            // Outlook collections are 1-based, so index 1 is the first recipient.
                            addressEntry = recipient.AddressEntry;

                            // Only addresses containing "@" are added here; other recipient
                            // addresses rely on the Exchange lookup below.
                            if (recipient.Address.Contains("@") == true)
                            {
                                emails.Add(recipient.Address);
                            }
                        }
                    }

                    if (addressEntry != null)
                    {
                        // The entry is tried as an Exchange user first, then as a distribution
                        // list; if both are null, nothing more is added.
                        var exchangeEntry = addressEntry.GetExchangeUser() ?? addressEntry.GetExchangeDistributionList();

                        if (exchangeEntry != null)
                        {
                            string email = exchangeEntry.PrimarySmtpAddress;
                            if (!string.IsNullOrEmpty(email) && (emails.Contains(email) == false)) emails.Add(email);
                            try
                            {
                                foreach (string address in exchangeEntry.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x800F101E"))
                                {
                                    int pos = address.IndexOf(':');
                                    string prefix = address.Substring(0, pos).ToUpper();
                                    string value = address.Substring(pos + 1);
                                    if (prefix == "SMTP" && (emails.Contains(value) == false)) emails.Add(value);
                                }
                            }
                            catch (COMException)
                            {
                            }
                        }
                    }
                    break;

                // 40 (Microsoft Outlook Contact)
                case 40:
                    // Contact addresses are added without the duplicate check used for mail items.
                    if (item.Email1AddressType.ToUpper() == "SMTP")
                    {
                        emails.Add(item.Email1Address);
                    }

                    if (item.Email2AddressType.ToUpper() == "SMTP")
                    {
                        emails.Add(item.Email2Address);
                    }

                    if (item.Email3AddressType.ToUpper() == "SMTP")
                    {
                        emails.Add(item.Email3Address);
                    }

                    break;

                // 44 (Microsoft Outlook Note)
                case 44:
                    // Notes have no address fields, so they return the empty list.
                    break;
            }

            return emails;
        }
    }
}
