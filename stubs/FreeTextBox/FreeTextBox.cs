// Stand-in for the third-party FreeTextBox rich-text editor, which NuGet does not serve.
// It offers only what ModerateLink uses (Text) and renders a plain multi-line text box.
using System.Web.UI.WebControls;

namespace FreeTextBoxControls
{
    public class FreeTextBox : TextBox
    {
        public FreeTextBox()
        {
            TextMode = TextBoxMode.MultiLine;
        }
    }
}
