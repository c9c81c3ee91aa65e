namespace KeyinWindow.Views.Cht
{
    /// <summary>
    /// The Chinese single window (window mode 1): one typing area; the paper is read from paper. ChtViewModel runs it.
    /// </summary>
    public partial class Cht_Single : System.Windows.Window
    {
        public Cht_Single()
        {
            InitializeComponent();
        }
    }
}
