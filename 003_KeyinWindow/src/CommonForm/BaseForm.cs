using System.Windows.Forms;

namespace KeyinWindow.CommonForm
{
    /// <summary>
    /// 共用表單基底：the base Form of the certification screens and the score result windows.
    /// </summary>
    public class BaseForm : Form
    {
    }
}
