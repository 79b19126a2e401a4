/*
 * Maps a chat-completions reply: a list of choices, each carrying a message with a role and text,
 * plus token counts under usage.
 */
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient.openai.openai.deployments.chat.completions
{
    public class Response
    {
        public string id { get; set; }
        /// <summary>
        /// The @ prefix lets the C# keyword object be used as the property name.
        /// </summary>
        public string @object { get; set; }
        /// <summary>
        /// Kept as a string and not parsed into a number or a date.
        /// </summary>
        public string created { get; set; }
        public string model { get; set; }
        public models.Choice[] choices { get; set; }
        public models.Usage usage { get; set; }
    }
}

namespace mimevel.apiclient.openai.models
{
    public class Choice
    {
        /// <summary>
        /// Position of this choice within the choices array.
        /// </summary>
        public int index { get; set; }
        public string finish_reason { get; set; }

        public Message message { get; set; }
    }

    public class Message
    {
        public string role { get; set; }
        public string content { get; set; }
    }

    public class Usage
    {
        public int completion_tokens { get; set; }
        public int prompt_tokens { get; set; }
        public int total_tokens { get; set; }
    }
}
