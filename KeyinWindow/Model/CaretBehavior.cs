using System.Windows.Controls;

namespace KeyinWindow.Model
{
    /// <summary>
    /// Where the caret of the typing area is.
    /// </summary>
    public static class CaretBehavior
    {
        /// <summary>
        /// The 0-based line that holds the caret.
        /// </summary>
        public static int GetLineIndex(TextBox textBox)
        {
            return textBox.GetLineIndexFromCharacterIndex(textBox.CaretIndex);
        }
    }
}
