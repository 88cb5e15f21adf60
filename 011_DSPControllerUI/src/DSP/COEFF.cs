/*
 * Precomputes sin and cos of ω and 2ω for log-spaced frequencies from 20 Hz to 20 kHz, which the
 * PIXELS classes read point by point to evaluate biquad responses. InitializeCoeff resizes the
 * four lists together to nrofpoints and then refills every entry, so all four always have the same
 * length.
 */
using System;
using System.Collections.Generic;

namespace DSP
{
    public class COEFF
    {
        public int nrofpoints = 0;
        public List<double> sin_omega = new List<double>();
        public List<double> sin_2omega = new List<double>();
        public List<double> cos_omega = new List<double>();
        public List<double> cos_2omega = new List<double>();
        public double samplerate = 48000;

        public COEFF()
        {
        }

        public COEFF(int points)
        {
            InitializeCoeff( points);
        }

        /// <summary>
        /// The early return compares only the point count. A change to samplerate is therefore
        /// applied only by a call with a different count.
        /// </summary>
        public void InitializeCoeff(int points)
        {
            if (nrofpoints == points)
            {
                return; //no need to recalculate for the same amount of points
            }
            nrofpoints = points;

            {
                var count = sin_omega.Count;
                if (count >= points )
                {
                    sin_omega.RemoveRange(nrofpoints, count - nrofpoints);
                    sin_2omega.RemoveRange(nrofpoints, count - nrofpoints);
                    cos_omega.RemoveRange(nrofpoints, count - nrofpoints);
                    cos_2omega.RemoveRange(nrofpoints, count - nrofpoints);

                }
                else if (count < nrofpoints)
                {
                    for (int i = count; i < nrofpoints; i++)
                    {
                        sin_omega.Add(0);
                        sin_2omega.Add(0);
                        cos_omega.Add(0);
                        cos_2omega.Add(0);
                    }

                }
            }
            double dd = Math.Log(1000);
            for (int i = 0; i < nrofpoints; i++)
            {
                // Point i maps to 20·1000^(i/(N−1)) Hz. With N = 301, i = 150 gives 20·√1000 ≈
                // 632.5 Hz and i = 300 gives 20 kHz.
                double frequency = 20*Math.Exp(i*dd/(nrofpoints - 1));
                double omega = 2*frequency*(Math.PI/samplerate);
                sin_omega[i] = Math.Sin(omega);
                sin_2omega[i] = Math.Sin(2*omega);
                cos_omega[i] = Math.Cos(omega);
                cos_2omega[i] = Math.Cos(2*omega);
            }
        }
    }
}
