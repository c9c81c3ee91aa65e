using System.Windows;
using System.Windows.Controls;
using KeyinWindow.ViewModel;

namespace KeyinWindow.Views
{
    /// <summary>
    /// The certification start screen (window mode 3): candidate, paper and drives, then test 1 and test 2;
    /// KeyinMainLVModel runs it.
    /// </summary>
    public partial class KeyinMainLV : Window
    {
        public KeyinMainLV()
        {
            InitializeComponent();
        }

        // The typed text of an editable ComboBox comes as the routed TextBoxBase.TextChanged event,
        // which an EventTrigger cannot name, so it is handed to the view model's command here.
        private void ExamPaperNo_TextChanged(object sender, TextChangedEventArgs e)
        {
            ((KeyinMainLVModel)DataContext).ExamPaperNoTextChangedCommand.Execute(e);
        }

        private void BackupDisk_TextChanged(object sender, TextChangedEventArgs e)
        {
            ((KeyinMainLVModel)DataContext).SelectBackupDiskChangedCommand.Execute(e);
        }
    }
}
