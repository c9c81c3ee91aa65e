namespace KeyinWindow.Views.Cht
{
    /// <summary>
    /// The Chinese double window (window modes 0 and 2): the paper's lines above the typing area. ChtViewModel runs it.
    /// </summary>
    public partial class Cht_Double : System.Windows.Window
    {
        public Cht_Double()
        {
            InitializeComponent();
        }
    }
}
