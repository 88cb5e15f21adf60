/*
 * Plain data holder for a drag: channel, tag, hover state, position and value.
 */
using System.Windows;

namespace ALSALIX
{
    public class DragOperation
    {
        public int mouseover = 0;
        public int chan = 0;
        public int tag = 0;
        public double Y = 0;
        public double X = 0;
        public double value = 0;
    }
}
