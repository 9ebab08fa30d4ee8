/*
 * Sets a control's Text from any thread: off the UI thread, SetText calls itself again through
 * Control.Invoke and blocks until the UI thread has set the text.
 */
using System.Windows.Forms;
using VelveRia;

namespace VelveRia
{
    /// <summary>
    /// Description of NORVATEC_Invokeing.
    /// </summary>
    public class NORVATEC_Invokeing
    {
        public delegate void ControlStringConsumer(Control control, string text);

        public void SetText(Control control, string text)
        {
            if (control.InvokeRequired)
                control.Invoke(new ControlStringConsumer(SetText), control, text);
            else
                control.Text = text;
        }
    }
}
