/*
 * Column-width event data that adds a size value alongside the column index kept by the base
 * class.
 */
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    public class FirmwareColumnSizeChangedEventArgs : ColumnWidthChangedEventArgs
    {
        private int m_size;
        public int Size { get { return m_size; } }

        public FirmwareColumnSizeChangedEventArgs(int index, int size) : base(index)
        {
            m_size = size;
        }
    }
}
