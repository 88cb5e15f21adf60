/*
 * Holds per-point lists for log magnitude, linear magnitude and phase in degrees and radians,
 * sized to a frequency grid and filled with neutral values. No response is calculated here.
 */
using System.Collections.Generic;

namespace DSP
{
    public class MISCPIXELS
    {
        public List<double> logM = new List<double>();
        public List<double> degPh = new List<double>();
        List<double> linM = new List<double>();
        List<double> radPh = new List<double>();


        public MISCPIXELS(int points)
        {
            InitializePixels(points);
        }

        /// <summary>
        /// Reading returns the length of logM; assigning resizes all four lists through
        /// InitializePixels.
        /// </summary>
        public int Count
        {
            get
            {
                return logM.Count;
            }
            set
            {
                InitializePixels(value);
            }
        }
        public void InitializePixels(int points)
        {
            var count = logM.Count;
            // An equal or smaller count trims the tail and resets every remaining entry. A larger
            // count appends neutral values and leaves existing entries as they are.
            if (count >= points)
            {
                logM.RemoveRange(points, count - points);
                linM.RemoveRange(points, count - points);
                degPh.RemoveRange(points, count - points);
                radPh.RemoveRange(points, count - points);

                for (int i = 0; i < points; i++)
                {
                    logM[i] = 0;
                    // Reset sets linM to 1, the same value growth adds, matching 0 dB.
                    linM[i] = 1;
                    degPh[i] = 0;
                    radPh[i] = 0;
                }

                return;
            }
            else if (count < points)
            {
                for (int i = count; i < points; i++)
                {
                    logM.Add(0);
                    linM.Add(1);
                    degPh.Add(0);
                    radPh.Add(0);
                }
            }
        }
    }
}
