using System.Windows.Forms;

namespace KeyinWindow.CommonForm
{
    /// <summary>
    /// The base Form of the certification screens and the score result windows.
    /// </summary>
    public class BaseForm : Form
    {
    }
}
