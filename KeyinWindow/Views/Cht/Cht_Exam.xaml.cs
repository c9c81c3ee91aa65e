namespace KeyinWindow.Views.Cht
{
    /// <summary>
    /// The Chinese certification window (window mode 3): the test, started at once with the
    /// given paper and time. ChtViewModel runs it.
    /// </summary>
    public partial class Cht_Exam : System.Windows.Window
    {
        public Cht_Exam()
        {
            InitializeComponent();
        }
    }
}
