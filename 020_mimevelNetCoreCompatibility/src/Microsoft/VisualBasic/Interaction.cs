using System;
using Microsoft.VisualBasic;

namespace mimevel.NetCore.Compatibility.Microsoft.VisualBasic
{
    /// <summary>
    /// Provides a reasonable fallback behaviour for some of the frequently-used methods of this class.
    /// </summary>
    public static class Interaction
    {
        /// <summary>
        /// Fallback for the message box: no dialog is shown.
        /// Returns: always MsgBoxResult.Cancel.
        /// </summary>
        /// <param name="Prompt">Required. String expression displayed as the message in the dialog box. The maximum length of Prompt is approximately 1024 characters, depending on the width of the characters used.
        /// If Prompt consists of more than one line, you can separate the lines using a carriage return character (Chr(13)), a linefeed character (Chr(10)), or carriage return?linefeed character combination (Chr(13) &amp; Chr(10)) between each line.</param>
        /// <param name="Buttons">Optional. Numeric expression that is the sum of values specifying the number and type of buttons to display, the icon style to use, the identity of the default button, and the modality of the message box. If you omit Buttons, the default value is 0.</param>
        /// <param name="Title">Optional. String expression displayed in the title bar of the dialog box. If you omit Title, the application name is placed in the title bar.</param>
        public static MsgBoxResult MsgBox(object Prompt, MsgBoxStyle Buttons = MsgBoxStyle.ApplicationModal, object Title = default(object))
        {
            // No dialog is shown. Callers always get Cancel, so script branches that depend on OK
            // or Yes never run.
            return MsgBoxResult.Cancel;
        }
        
        /// <summary> 
        /// Fallback for the input box: no dialog is shown, the default response is returned.
        /// </summary>
        /// <param name="Prompt">Required. String expression displayed as the message in the dialog box. The maximum length of Prompt is approximately 1024 characters, depending on the width of the characters used.
        /// If Prompt consists of more than one line, you can separate the lines using a carriage return character (Chr(13)), a linefeed character (Chr(10)), or carriage return?linefeed character combination (Chr(13) &amp; Chr(10)) between each line.</param>
        /// <param name="Title">Optional. String expression displayed in the title bar of the dialog box. If you omit Title, the application name is placed in the title bar.</param>
        /// <param name="DefaultResponse">Optional. String expression displayed in the text box as the default response if no other input is provided. If you omit DefaultResponse, the displayed text box is empty.</param>
        /// <param name="XPos">Optional. Numeric expression specifying, in twips, the horizontal distance of the left edge of the dialog box from the left edge of the screen.</param>
        /// <param name="YPos">Optional. Numeric expression specifying, in twips, the vertical distance of the upper edge of the dialog box from the top of the screen. If YPos is omitted, the dialog box is positioned approximately one third of the way down the screen.</param>
        public static string InputBox(string Prompt, string Title = "", string DefaultResponse = "", int XPos = -1, int YPos = -1)
        {
            // Returns the default response as if the user had accepted it; with no default given,
            // the result is the empty string.
            return DefaultResponse;
        }
        
        /// <summary>
        /// Retrieves the value associated with an environment string. Returns: Environment-string assignment.
        /// </summary>
        public static string Environ(string Expression) => Environment.GetEnvironmentVariable(Expression);
        
        /// <summary>
        /// Returns the later of the two dates. When they are equal, date2 is returned.
        /// </summary>
        public static DateTime Max(DateTime date1, DateTime date2)
        {
            return date1 > date2 ? date1 : date2;
        }
    }
}
