using Newtonsoft.Json.Linq;

namespace App.Messaging
{
    /// <summary>
    /// One entry of an archived team's members or owners file, kept as read from the JSON.
    /// </summary>
    public class MessageHolder
    {
        public MessageHolder(JToken value)
        {
            Value = value;
        }

        public JToken Value { get; }
    }
}
