/*
 * Wraps a dynamically typed chat message and copies its fields into plain string properties when
 * constructed. The constructor stores the object and then loads the id, sender display name,
 * last-modified time and body through FSObjectBase.GetOrDefault, passing an empty-string default.
 * It strips tags from the body and joins attachment names. An exception at any step is logged and
 * stops loading, so properties set before that step keep their values and the rest stay unset.
 */
using Core.FileSystem;

using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Core.Export.Teams
{
    public class MessageInfo
    {
        private dynamic Message_Info { get; set; }

        public MessageInfo(dynamic messageObject, bool isReply)
        {
            Message_Info = messageObject;
            LoadProperties(isReply);
        }

        private void LoadProperties(bool isReply)
        {
            StringBuilder attachments = new StringBuilder();
            try
            {
                Id = Message_Info.id;
                From = FSObjectBase.GetOrDefault<dynamic>(() => Message_Info?.from?.user?.displayName, "UserDisplayName", string.Empty);
                Date = FSObjectBase.GetOrDefault<dynamic>(() => Message_Info?.lastModifiedDateTime, "LastModifiedDateTime", string.Empty);
                Message = StripHTML(Convert.ToString(FSObjectBase.GetOrDefault<dynamic>(() => Message_Info?.body?.content, "BodyContent", string.Empty)));
                foreach (var att in Message_Info.attachments)
                {
                    if (att != null)
                    {
                        attachments.Append(att.name + ", ");
                    }
                }
                // Each name is appended with ", ", so trimming the trailing spaces and commas
                // drops the last separator: names a and b give "a, b, " and then "a, b".
                Attachments = attachments.ToString().TrimEnd(' ', ',');
                IsReply = isReply;
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "MessageInfo", "LoadProperties", ex.Message);
            }
        }

        public string Id { get; set; }
        public string From { get; set; }
        public string Message { get; set; }
        public string Attachments { get; set; }
        public bool IsReply { get; set; }
        public string Date { get; set; }

        public string StripHTML(string input)
        {
            // The lazy match removes each tag on its own, so "<p>Hi</p>" becomes "Hi".
            return Regex.Replace(input, "<.*?>", String.Empty);
        }
    }
}
