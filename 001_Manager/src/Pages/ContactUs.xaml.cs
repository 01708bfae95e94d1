/*
 * Validates a support contact form and sends its contents as a mail through Simple MAPI.
 * Focus-loss and drop-down handlers each write a message, or an empty string, into the matching
 * error text block. The send button combines a check of field contents and those error texts with
 * the name and email checks before it builds the mail body. Loading the page prefills product,
 * version, operating system, service pack, license type and customer details. The nested MAPI
 * sender queues recipients and attachment paths in lists, copies them into unmanaged arrays for
 * MAPISendMail, then frees that memory and empties the lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using Manager.View;
using Manager.ViewModel;
namespace Manager.Pages
{
    public partial class ContactUsPage : ContentPage
    {
        /// <summary>
        /// Passes a fixed page key string to ContentPage; InitializeComponent must run first so
        /// that the named controls every handler reads exist.
        /// </summary>
        public ContactUsPage() : base("PRODUCT-CONTACT-PAGE")
        {
            InitializeComponent();
        }

        /// <summary>
        /// Index 0 of the salutation list counts as "nothing chosen". The check runs only when the
        /// drop-down closes, so selection changes made without opening the list do not update the
        /// error text.
        /// </summary>
        private void SalutationComboBox_DropDownClosed(object sender, EventArgs e)
        {
            if (salutationComboBox.SelectedIndex == 0)
            {
                salutationErrorText.Text = "The Salutation field is required";
            }
            else
            {
                salutationErrorText.Text = "";
            }
        }

        /// <summary>
        /// Checks for blank input first, then for forbidden characters; an empty error text is what
        /// ContactUsDetailsValidation reads as "this field has no error".
        /// </summary>
        private void FirstNameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(firstNameTextBox.Text))
            {
                firstNameErrorText.Text = "The below field is required";
            }
            else
            {
                if (!IsFirstNameValid())
                {
                    firstNameErrorText.Text = "Only alphabets are allowed";
                }
                else
                {
                    firstNameErrorText.Text = "";
                }
            }
        }

        /// <summary>
        /// Same two-step check as the first-name handler, writing into the last-name error text.
        /// </summary>
        private void LastNameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(lastNameTextBox.Text))
            {
                lastNameErrorText.Text = "The below field is required";
            }
            else
            {
                if (!IsLastNameValid())
                {
                    lastNameErrorText.Text = "Only alphabets are allowed";
                }
                else
                {
                    lastNameErrorText.Text = "";
                }
            }
        }

        /// <summary>
        /// Fails the name if either unanchored pattern finds a match anywhere in the text. For
        /// example "Ann3" fails on the digit and "An*n" fails on the asterisk, while "Anne-Marie"
        /// passes because hyphens are not listed.
        /// </summary>
        private bool IsFirstNameValid()
        {
            // $, ?, >, < and * are regex metacharacters, so they are escaped to match literally;
            // the alternation matches any single one of the nine listed characters.
            string s1 = "!|@|#|\\$|%|\\?|\\>|\\<|\\*";
            string s2 = "1|2|3|4|5|6|7|8|9|0";
            if (System.Text.RegularExpressions.Regex.IsMatch(firstNameTextBox.Text, s1) || System.Text.RegularExpressions.Regex.IsMatch(firstNameTextBox.Text, s2))
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Uses the same character rules as IsFirstNameValid, applied to the last-name box.
        /// </summary>
        private bool IsLastNameValid()
        {
            string regularExpressions1 = "!|@|#|\\$|%|\\?|\\>|\\<|\\*";
            string regularExpressions2 = "1|2|3|4|5|6|7|8|9|0";
            if (System.Text.RegularExpressions.Regex.IsMatch(lastNameTextBox.Text, regularExpressions1)
            || System.Text.RegularExpressions.Regex.IsMatch(lastNameTextBox.Text, regularExpressions2))
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Returns true when the address does NOT match, so callers negate it to test for a valid
        /// address. The pattern needs a local part of at least two characters that starts with a
        /// letter and ends with a letter or digit, then "@" and a domain of at least two
        /// characters, then a final dot and a suffix of two or more letters. A one-letter local
        /// part therefore fails. TrimEnd drops trailing spaces only, so a leading space still fails
        /// the initial letter check.
        /// </summary>
        private bool IsEmailInvalid()
        {
            if (!System.Text.RegularExpressions.Regex.IsMatch(emailTextBox.Text.TrimEnd(), "^[a-zA-Z][\\w\\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\\w\\.-]*[a-zA-Z0-9]\\.[a-zA-Z][a-zA-Z\\.]*[a-zA-Z]$"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Runs a cascade of checks over field lengths and error texts; each failing branch shows
        /// the validation summary and returns false. Only the branch where every field has text,
        /// after no error text was found non-empty, hides and clears the summary and returns true.
        /// Any exception is logged and also yields false.
        /// </summary>
        private bool ContactUsDetailsValidation()
        {
            try
            {
                // This first gate looks at salutation, first name, last name, company, problem
                // description, user status and service pack. When one of these is empty, the
                // nested test decides whether to fail here.
                if (salutationComboBox.SelectedIndex == 0
                || firstNameTextBox.Text.Length == 0
                || lastNameTextBox.Text.Length == 0
                || companyTextBox.Text.Length == 0
                || problemDescriptionTextBox.Text.Length == 0
                || userStatusTextBox.Text.Length == 0
                || servicePackTextBox.Text.Length == 0)
                {
                    // Fails early when, besides an empty field, at least one of the listed error
                    // texts is empty.
                    if (salutationErrorText.Text == ""
                    || firstNameErrorText.Text == ""
                    || lastNameErrorText.Text == ""
                    || emailErrorText.Text == ""
                    || companyErrorText.Text == ""
                    || problemDescriptionErrorText.Text == ""
                    || userStatusErrorText.Text == ""
                    || servicePackErrorText.Text == "")
                    {
                        validationSummaryText.Visibility = System.Windows.Visibility.Visible;
                        return false;
                    }
                }
                // Reached only when the first gate did not return. Fails when every field, the
                // email field included, is empty.
                if (salutationComboBox.SelectedIndex == 0
                && firstNameTextBox.Text.Length == 0
                && lastNameTextBox.Text.Length == 0
                && emailTextBox.Text.Length == 0
                && companyTextBox.Text.Length == 0
                && userStatusTextBox.Text.Length == 0
                && problemDescriptionTextBox.Text.Length == 0
                && servicePackTextBox.Text.Length == 0)
                {
                    validationSummaryText.Visibility = Visibility.Visible;
                    return false;
                }
                else if (salutationErrorText.Text != ""
                    || firstNameErrorText.Text != ""
                    || lastNameErrorText.Text != ""
                    || emailErrorText.Text != ""
                    || companyErrorText.Text != ""
                    || userStatusErrorText.Text != ""
                    || productErrorText.Text != ""
                    || versionErrorText.Text != ""
                    || operatingSystemErrorText.Text != ""
                    || servicePackErrorText.Text != ""
                    || problemDescriptionErrorText.Text != "")
                {
                    // Any non-empty error text, including the product, version and operating
                    // system ones, blocks sending even if the field has since been filled. The
                    // handler for that field must run again to clear it.
                    validationSummaryText.Visibility = Visibility.Visible;
                    return false;
                }
                else if (salutationComboBox.SelectedIndex != 0
                && firstNameTextBox.Text.Length != 0
                && lastNameTextBox.Text.Length != 0
                && emailTextBox.Text.Length != 0
                && companyTextBox.Text.Length != 0
                && userStatusTextBox.Text.Length != 0
                && productTextBox.Text.Length != 0
                && versionTextBox.Text.Length != 0
                && operatingSystemTextBox.Text.Length != 0
                && servicePackTextBox.Text.Length != 0
                && problemDescriptionTextBox.Text.Length != 0)
                {
                    // Success path. Example: all eleven fields filled and every error text empty
                    // skips the first three branches and lands here.
                    validationSummaryText.Visibility = Visibility.Collapsed;
                    validationSummaryText.Text = "";
                    return true;
                }
                else
                {
                    // Reached when no error text is set but at least one field is still empty.
                    validationSummaryText.Visibility = Visibility.Visible;
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Logged with an empty Guid and the page and method names; execution then falls
                // through to the final return false.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ContactUsPage),
                nameof(ContactUsDetailsValidation), ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Wraps a single MAPISendMail call. Recipients and attachment paths are queued in two
        /// lists, SendMail marshals them into unmanaged arrays referenced from a MapiMessage, and
        /// Cleanup frees those arrays and empties both lists. An instance can therefore be refilled
        /// and used again after each send.
        /// </summary>
        class MapiMailSender
        {
            #region API - Member

            /// <summary>
            /// MAPI_LOGON_UI lets MAPI show a logon prompt if needed; MAPI_DIALOG additionally
            /// makes the mail client show its compose dialog instead of sending straight away.
            /// </summary>
            private const int MAPI_LOGON_UI = 0x00000001;
            private const int MAPI_DIALOG = 0x00000008;
            /// <summary>
            /// Upper bound checked in GetAttachments; 21 or more queued paths result in no
            /// attachments at all, not a truncated list.
            /// </summary>
            private const int MaxAttachments = 20;

            /// <summary>
            /// MapiMessage is a class with sequential layout, so the marshaler passes it as a
            /// pointer to a copy of its fields. The embedded IntPtr arrays are passed through as
            /// raw pointers.
            /// </summary>
            [DllImport("MAPI32.DLL")]
            static extern int MAPISendMail(
                IntPtr sess,
                IntPtr hwnd,
                MapiMessage message,
                int flg,
                int rsv);

            #endregion

            #region Error information
            /// <summary>
            /// Indexed directly by the MAPI return code, so order matters: 27 entries cover codes 0
            /// to 26, and GetLastError relies on that count.
            /// </summary>
            readonly string[] errors = new string[] {
            "OK", "User abort", "General MAPI failure", "MAPI login failure",
            "Disk full", "Insufficient memory", "Access denied", "-unknown-",
            "Too many sessions", "Too many files were specified",
             "Too many recipients were specified", "A specified attachment was not found",
             "Attachment open failure", "Attachment write failure", "Unknown recipient",
            "Bad recipient type", "No messages", "Invalid message", "Text too large",
            "Invalid session", "Type not supported", "A recipient was specified ambiguously",
            "Message in use", "Network failure", "Invalid edit fields",
            "Invalid recipients", "Not supported"
            };

            /// <summary>
            /// Values become MapiRecipDesc.recipClass: 0 originator, 1 To, 2 Cc, 3 Bcc, numbered
            /// implicitly from MAPI_ORIG.
            /// </summary>
            private enum HowTo
            {
                MAPI_ORIG = 0,
                MAPI_TO,
                MAPI_CC,
                MAPI_BCC
            };

            /// <summary>
            /// All three public adders delegate to AddRecipient, which always returns true; the
            /// recipient only takes effect at the next send.
            /// </summary>
            public bool AddRecipientTo(string email)
            {
                return AddRecipient(email, HowTo.MAPI_TO);
            }

            public bool AddRecipientCC(string email)
            {
                return AddRecipient(email, HowTo.MAPI_CC);
            }

            public bool AddRecipientBCC(string email)
            {
                return AddRecipient(email, HowTo.MAPI_BCC);
            }

            #endregion

            /// <summary>
            /// Holds the code of the most recent MAPISendMail call for GetLastError; Cleanup resets
            /// it to 0.
            /// </summary>
            int lastError = 0;

            /// <summary>
            /// Pending recipients and attachment paths for the next send; both lists are emptied by
            /// Cleanup after each send.
            /// </summary>
            List<MapiRecipDesc> mrds = new List<MapiRecipDesc>();
            List<string> m_files = new List<string>();


            /// <summary>
            /// Allows you to add multiple Attachments
            /// </summary>
            /// <param name="attachments">Multiple files as List</param>
            public void AddAttachments(List<string> attachments)
            {
                // No count check happens here; the 20-file limit is applied only when the message
                // is built.
                m_files.AddRange(attachments);
            }

            /// <summary>
            /// Allows you to add single attachment.
            /// For multiple attachments use AddAttachments(List<string> attachments)
            /// </summary>
            /// <param name="strAttachmentFileName">Attachments filename "C:/folder/document.pdf"</param>
            public void AddAttachment(string strAttachmentFileName)
            {
                m_files.Add(strAttachmentFileName);
            }

            /// <summary>
            /// Popup mode adds MAPI_DIALOG so the user can review or edit the message; direct mode
            /// passes only the logon flag.
            /// </summary>
            public int SendMailPopup(string strSubject, string strBody)
            {
                return SendMail(strSubject, strBody, MAPI_LOGON_UI | MAPI_DIALOG);
            }

            public int SendMailDirect(string strSubject, string strBody)
            {
                return SendMail(strSubject, strBody, MAPI_LOGON_UI);
            }

            /// <summary>
            /// Builds the message, copies the queued recipients and files into unmanaged memory,
            /// calls MAPI, reports errors, then frees everything. Cleanup runs after the call
            /// whatever its result, so the unmanaged blocks are released once per send.
            /// </summary>
            private int SendMail(string strSubject, string strBody, int how)
            {
                MapiMessage msg = new MapiMessage();
                msg.subject = strSubject;
                msg.noteText = strBody;

                // The out arguments write the counts straight into the message fields, keeping
                // each pointer paired with its element count.
                msg.recips = GetRecipients(out msg.recipCount);
                msg.files = GetAttachments(out msg.fileCount);

                // A zero session handle and a zero parent window are passed; the call blocks until
                // the mail client returns.
                lastError = MAPISendMail(new IntPtr(0), new IntPtr(0), msg, how, 0);
                // Codes 0 (success) and 1 (user abort) are not reported; anything higher is shown
                // with its text from GetLastError.
                if (lastError > 1)
                    System.Windows.Forms.MessageBox.Show(GetLastError(), "Dockit Archiver");

                Cleanup(ref msg);

                return lastError;
            }

            /// <summary>
            /// ADD Receiver of eMail
            /// </summary>
            /// <param name="email">eMail of receiver</param>
            private bool AddRecipient(string email, HowTo howTo)
            {
                // The queued string is stored as the recipient's display name; the address field
                // is left null.
                MapiRecipDesc mapiRecipDesc = new MapiRecipDesc();
                mapiRecipDesc.recipClass = (int)howTo;
                mapiRecipDesc.name = email;
                mrds.Add(mapiRecipDesc);
                return true;
            }


            /// <summary>
            /// Packs the recipient list into one contiguous unmanaged block. Example: with 2
            /// recipients and a structure size of S bytes, 2*S bytes are allocated; the first
            /// record goes at offset 0 and the second at offset S. An empty list returns
            /// IntPtr.Zero with a count of 0.
            /// </summary>
            private IntPtr GetRecipients(out int recipCount)
            {
                recipCount = 0;
                if (mrds.Count == 0)
                    return IntPtr.Zero;

                int size = Marshal.SizeOf(typeof(MapiRecipDesc));
                IntPtr intPtr = Marshal.AllocHGlobal(mrds.Count * size);

                long ptr = (long)intPtr;
                foreach (MapiRecipDesc mapiDesc in mrds)
                {
                    // fDeleteOld is false because the block is freshly allocated and holds no
                    // strings that need freeing first.
                    Marshal.StructureToPtr(mapiDesc, (IntPtr)ptr, false);
                    ptr += size;
                }

                recipCount = mrds.Count;
                return intPtr;
            }

            /// <summary>
            /// Create structures from List<string> m_files
            /// so they can be accepted by MapiSendMail
            /// </summary>
            /// <param name="fileCount">Number of attachments</param>
            /// <returns>Pointer pointing to attachments</returns>
            private IntPtr GetAttachments(out int fileCount)
            {
                // A null or empty list, or more than MaxAttachments paths, produces a zero pointer
                // and a count of 0, so the mail goes out with no attachments.
                fileCount = 0;
                if (m_files == null)
                    return IntPtr.Zero;

                if ((m_files.Count <= 0) || (m_files.Count > MaxAttachments))
                    return IntPtr.Zero;

                int size = Marshal.SizeOf(typeof(MapiFileDesc));
                IntPtr intPtr = Marshal.AllocHGlobal(m_files.Count * size);

                // One managed descriptor is reused for every file: StructureToPtr copies its
                // current fields into the block, so later changes do not affect records already
                // written.
                MapiFileDesc mapiFileDesc = new MapiFileDesc();
                // A position of -1 tells MAPI not to place the attachment at a character position
                // in the body text.
                mapiFileDesc.position = -1;
                long ptr = (long)intPtr;
                foreach (string strFileName in m_files)
                {
                    // The display name is the last path segment; for "C:/folder/document.pdf" it
                    // becomes "document.pdf", while path keeps the full string.
                    mapiFileDesc.name = Path.GetFileName(strFileName);
                    mapiFileDesc.path = strFileName;
                    Marshal.StructureToPtr(mapiFileDesc, (IntPtr)ptr, false);
                    ptr += size;
                }

                fileCount = m_files.Count;
                return intPtr;
            }

            /// <summary>
            /// Must walk exactly the counts written during marshaling, because DestroyStructure
            /// frees the unmanaged strings inside each record before FreeHGlobal releases the block
            /// itself.
            /// </summary>
            private void Cleanup(ref MapiMessage msg)
            {
                // The record size is recomputed for files below, because the two descriptor types
                // differ in layout.
                int size = Marshal.SizeOf(typeof(MapiRecipDesc));
                long ptr = 0;

                if (msg.recips != IntPtr.Zero)
                {
                    ptr = (long)msg.recips;
                    for (int i = 0; i < msg.recipCount; i++)
                    {
                        Marshal.DestroyStructure((IntPtr)ptr, typeof(MapiRecipDesc));
                        ptr += size;
                    }
                    Marshal.FreeHGlobal(msg.recips);
                }

                if (msg.files != IntPtr.Zero)
                {
                    size = Marshal.SizeOf(typeof(MapiFileDesc));

                    ptr = (long)msg.files;
                    for (int i = 0; i < msg.fileCount; i++)
                    {

                        Marshal.DestroyStructure((IntPtr)ptr, typeof(MapiFileDesc));
                        ptr += size;
                    }
                    Marshal.FreeHGlobal(msg.files);
                }

                // Emptying the queues means a second send from the same instance will not repeat
                // the earlier recipients or attachments.
                mrds.Clear();
                m_files.Clear();

                lastError = 0;
            }


            /// <summary>
            /// Codes 0 to 26 map to the errors table; any other value is formatted as "MAPI error
            /// [n]", for example 30 gives "MAPI error [30]".
            /// </summary>
            public string GetLastError()
            {
                if (lastError <= 26)
                    return errors[lastError];
                return "MAPI error [" + lastError.ToString() + "]";
            }
        }

        /// <summary>
        /// Structure containing information about a file attachment
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class MapiFileDesc
        {
            /// <summary>
            /// Reserved; must be 0
            /// </summary>
            public int reserved;

            /// <summary>
            /// Flags
            /// </summary>
            public int flags;

            /// <summary>
            /// Character in MapiMessage.noteText at which to 
            /// place the attachment; can be –1, in which case 
            /// the attachment is ignored
            /// </summary>
            public int position;

            /// <summary>
            /// Pathname (DOS pathname, or as required by subsystem)
            /// </summary>
            public string path;

            /// <summary>
            /// File name (as displayed to user)
            /// </summary>
            public string name;

            /// <summary>
            /// Type of encoding, can be NULL
            /// </summary>
            public IntPtr type;
        }

        /// <summary>
        /// Structure specifying a message recipient
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class MapiRecipDesc
        {
            /// <summary>
            /// Reserved; must be 0
            /// </summary>
            public int reserved;

            /// <summary>
            /// Recipient class
            /// </summary>
            public int recipClass;

            /// <summary>
            /// Recipient name (as displayed to user)
            /// </summary>
            public string name;

            /// <summary>
            /// Recipient address (according to addressing type)
            /// </summary>
            public string address;

            /// <summary>
            /// Size in bytes of a subsystem-specific entry identifier
            /// </summary>
            public int eIDSize;

            /// <summary>
            /// Subsystem-specific entry identifier
            /// </summary>
            public IntPtr entryID;
        }

        /// <summary>
        /// Structure containing information about a message
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class MapiMessage
        {
            /// <summary>
            /// Reserved; should be 0
            /// </summary>
            public int reserved;

            /// <summary>
            /// Message subject 
            /// (MapiMessage.noteText is the message body)
            /// </summary>
            public string subject;

            /// <summary>
            /// Message text
            /// </summary>
            public string noteText;

            /// <summary>
            /// Message class
            /// Type of message; can be point to a zero-length 
            /// string, or be NULL; some of the more common message 
            /// classes are:
            /// IPM.Microsoft Mail.Note,
            /// IPM.Microsoft Schedule.MtgReq,
            /// IPM.Microsoft Schedule.MtgRespP,
            /// IPM.Microsoft Schedule.MtgRespN,
            /// IPM.Microsoft Schedule.MtgRespA,
            /// IPM.Microsoft Schedule.MtgCncl
            /// </summary>
            public string messageType;

            /// <summary>
            /// Date received (YYYY/MM/DD HH:MM) 
            /// </summary>
            public string dateReceived;

            /// <summary>
            /// Conversation thread ID
            /// </summary>
            public string conversationID;

            /// <summary>
            /// Flags
            /// </summary>
            public int flags;

            /// <summary>
            /// Originator (sender) of the message
            /// </summary>
            public IntPtr originator;

            /// <summary>
            /// Count of recipient structures
            /// </summary>
            public int recipCount;

            /// <summary>
            /// Pointer to array of recipient structures
            /// </summary>
            public IntPtr recips;

            /// <summary>
            /// Count of file structures
            /// </summary>
            public int fileCount;

            /// <summary>
            /// Pointer to array of file attachment structures
            /// </summary>
            public IntPtr files;
        }

        /// <summary>
        /// Lets the user pick several files and appends each full path followed by " ; " to the
        /// attachments box. The send handler later splits this text on semicolons.
        /// </summary>
        private void BrowseButton_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog openFileDialog1 = new OpenFileDialog();
            openFileDialog1.Multiselect = true;
            string filename = string.Empty;
            // A cancelled dialog leaves filename empty, so the attachments box stays unchanged.
            if (openFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                if (openFileDialog1.FileNames != null)
                {
                    foreach (string strFile in openFileDialog1.FileNames)
                    {
                        try
                        {
                            FileInfo objFI = new FileInfo(strFile);
                            // Example: picking two files yields "C:\a.txt ; C:\b.pdf ; ", which
                            // always ends in a separator followed by a space.
                            filename = filename + objFI.FullName + " ; ";
                        }
                        catch (Exception Ex)
                        {
                            // A path that FileInfo rejects is reported and skipped; the remaining
                            // selected files are still added.
                            System.Windows.Forms.MessageBox.Show("Error: Could not read file from disk. Original error: " + Ex.Message);
                        }
                    }
                }
            }

            // The new paths are appended, so earlier selections remain in the box.
            if (!string.IsNullOrEmpty(filename))
            {
                attachmentsTextBox.Text += filename;
            }
        }

        /// <summary>
        /// Sends only when the combined form check passes, the email matches, and both names pass
        /// the character check, evaluated in that order. The body is plain text with one "Label :
        /// value" pair per field, separated by blank lines.
        /// </summary>
        private void SendButton_Click(object sender, RoutedEventArgs e)
        {

            if (ContactUsDetailsValidation())
            {
                if (!IsEmailInvalid())
                {
                    if (IsFirstNameValid())
                    {
                        if (IsLastNameValid())
                        {
                            try
                            {

                                // The displayed salutation text is joined with the first and last
                                // names, separated by single spaces.
                                string Name = salutationComboBox.Text +" "+ firstNameTextBox.Text +" "+ lastNameTextBox.Text;
                                List<string> listOfAttachments = new List<string>();
                                // A new sender is created per click, so no recipients or
                                // attachments carry over from earlier clicks.
                                MapiMailSender objEmail = new MapiMailSender();
                                // A blank attachments box sends the mail with no files; otherwise
                                // the box is parsed into paths first.
                                if (string.IsNullOrWhiteSpace(attachmentsTextBox.Text.ToString()))
                                {
                                    objEmail.AddRecipientTo("support@pelvera.com");
                                    objEmail.SendMailPopup("Support Query", "Dear Pelvera," + "\n\n" +
                                                                           "Name : " + Name.ToString() + "\n\n" +
                                                                           "E-Mail : " + emailTextBox.Text + "\n\n" +
                                                                           "Company : " + companyTextBox.Text + "\n\n" +
                                                                           "User Status : " + userStatusTextBox.Text + "\n\n" +
                                                                           "Product : " + productTextBox.Text + "\n\n" +
                                                                           "Version : " + versionTextBox.Text + "\n\n" +
                                                                           "Operating System : " + operatingSystemTextBox.Text + "\n\n" +
                                                                           "Service Pack : " + servicePackTextBox.Text + "\n\n" +
                                                                           "Problem Description : " + problemDescriptionTextBox.Text

                                    );
                                }
                                else
                                {
                                    // Example: "C:\a.txt ; C:\b.pdf ; " splits into "C:\a.txt ", "
                                    // C:\b.pdf " and " ". Entries that are truly empty are
                                    // removed, but whitespace-only ones are kept.
                                    string[] strFilesList = attachmentsTextBox.Text.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries);

                                    // Drops the whitespace-only piece left by the trailing " ; "
                                    // that the browse button writes; only the last element is
                                    // checked.
                                    if (string.IsNullOrWhiteSpace(strFilesList[strFilesList.Length - 1]))
                                    {
                                        strFilesList = strFilesList.Take(strFilesList.Count() - 1).ToArray();
                                    }

                                    foreach (string strAttactment in strFilesList)
                                    {
                                        // Trimming removes the spaces around each separator so
                                        // MAPI receives the bare path.
                                        listOfAttachments.Add(strAttactment.Trim());
                                    }

                                    // Attachments are queued before sending; the 20-file limit is
                                    // enforced inside the sender when it builds the message.
                                    objEmail.AddAttachments(listOfAttachments);
                                    objEmail.AddRecipientTo("support@pelvera.com");
                                    objEmail.SendMailPopup("Support Query", "Dear Pelvera," + "\n\n" +
                                                                           "Name : " + Name.ToString() + "\n\n" +
                                                                           "E-Mail : " + emailTextBox.Text + "\n\n" +
                                                                           "Company : " + companyTextBox.Text + "\n\n" +
                                                                           "User Status : " + userStatusTextBox.Text + "\n\n" +
                                                                           "Product : " + productTextBox.Text + "\n\n" +
                                                                           "Version : " + versionTextBox.Text + "\n\n" +
                                                                           "Operating System : " + operatingSystemTextBox.Text + "\n\n" +
                                                                           "Service Pack : " + servicePackTextBox.Text + "\n\n" +
                                                                           "Problem Description : " + problemDescriptionTextBox.Text
                                    );
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any exception while building or sending is shown to the user
                                // with its full text and is not rethrown.
                                System.Windows.Forms.MessageBox.Show(ex.ToString());
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Blank input and a malformed address get different messages; an empty error text clears
        /// the email field's blocking entry in ContactUsDetailsValidation.
        /// </summary>
        private void EmailTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(emailTextBox.Text))
            {
                emailErrorText.Text = "The below field is required";
            }
            else
            {
                if (IsEmailInvalid())
                {
                    emailErrorText.Text = "Enter Valid Email-Id";
                }
                else
                {
                    emailErrorText.Text = "";
                }
            }
        }

        /// <summary>
        /// The required-only handlers below follow one pattern: whitespace-only text counts as
        /// missing, and any other text clears the error.
        /// </summary>
        private void CompanyTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(companyTextBox.Text))
            {
                companyErrorText.Text = "The below field is required";
            }
            else
            {
                companyErrorText.Text = "";
            }
        }

        private void UserStatusTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(userStatusTextBox.Text))
            {
                userStatusErrorText.Text = "The below field is required";
            }
            else
            {
                userStatusErrorText.Text = "";
            }
        }

        /// <summary>
        /// Product, version, operating system and service pack are prefilled on load; their errors
        /// appear only if the user blanks the field and then leaves it.
        /// </summary>
        private void ProductTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(productTextBox.Text))
            {
                productErrorText.Text = "The below filed is required";
            }
            else
            {
                productErrorText.Text = "";
            }
        }

        private void VersionTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(versionTextBox.Text))
            {
                versionErrorText.Text = "The below filed is required";
            }
            else
            {
                versionErrorText.Text = "";
            }
        }

        private void OperatingSystemTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(operatingSystemTextBox.Text))
            {
                operatingSystemErrorText.Text = "The below filed is required";
            }
            else
            {
                operatingSystemErrorText.Text = "";
            }
        }

        private void ServicePackTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(servicePackTextBox.Text))
            {
                servicePackErrorText.Text = "The below field is required";
            }
            else
            {
                servicePackErrorText.Text = "";
            }
        }

        private void ProblemDescriptionTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(problemDescriptionTextBox.Text))
            {
                problemDescriptionErrorText.Text = "The below field is required";
            }
            else
            {
                problemDescriptionErrorText.Text = "";
            }
        }

        /// <summary>
        /// Queues the prefill on the application dispatcher and awaits it, so base.OnPageLoaded
        /// runs only after the fields hold their values.
        /// </summary>
        protected override async void OnPageLoaded()
        {
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                // The service pack string comes from the running OS version, and the operating
                // system box gets that OS version's full ToString text.
                string operatingSystemServicePack = System.Environment.OSVersion.ServicePack;
                OperatingSystem operatingSystem = System.Environment.OSVersion;
                productTextBox.Text = Core.Product.FullName;
                versionTextBox.Text = Core.Product.Version;
                operatingSystemTextBox.Text = operatingSystem.ToString();
                servicePackTextBox.Text = operatingSystemServicePack.ToString();

                // The license evaluation object supplies the customer email and name; the user
                // status comes from the product's license type.
                ZalvaVik.Fennodex_LicEvaluation fennodex_LicEvaluation = new ZalvaVik.Fennodex_LicEvaluation();
                // Programmatic assignment raises no LostFocus, so prefilled fields leave their
                // error texts as they were.
                emailTextBox.Text  = fennodex_LicEvaluation.CustomerEmail;
                userStatusTextBox.Text = Core.Product.LicenseType;
                companyTextBox.Text = fennodex_LicEvaluation.CustomerName;
            }));
            base.OnPageLoaded();
        }
    }
}
