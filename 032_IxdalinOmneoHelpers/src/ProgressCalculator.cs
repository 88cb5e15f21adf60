using System;

namespace Ixdalin.Omneo.Helpers
{
    /// <summary>
    /// The ProgressCalulctor class provides free (static) methods to calculate operation
    /// progress percentages based on different input. These methods can be used
    /// to report progress by methods that are actually taking a long time to complete.
    /// <para>
    /// Currently four calculation methods are provided:
    /// <list type="numbered">
    /// <item>
    /// <description>
    /// <see cref="CalculateProgress(double, double)">CalculateProgress(double currentValue, double endValue)</see>
    /// </description>
    /// </item>
    /// <item>
    /// <description>
    /// <see cref="CalculateProgress(double, double, double, double)">CalculateProgress(double partStartPercentage, double partTotalPercentage, double currentValue, double endValue)</see>
    /// </description>
    /// </item>
    /// <item>
    /// <description>
    /// <see cref="CalculateAsymptoticProgress(double, double)">CalculateAsymptoticProgress(double currentValue, double endValue)</see>
    /// </description>
    /// </item>
    /// <item>
    /// <description>
    /// <see cref="CalculateAsymptoticProgress(double, double, double, double)">CalculateAsymptoticProgress(double partStartPercentage, double partTotalPercentage, double currentValue, double endValue)</see>
    /// </description>
    /// </item>
    /// </list></para>
    /// <para>
    /// The first one is the most straight forward calculator, where you specify the current progres and
    /// the progress that should be reached at the end of the operation.
    /// </para>
    /// <para>
    /// The second method is like the first one, but handles split operations with each their own progress bar.
    /// In addition to current and end progress it takes the percentage at which the progress bar was started,
    /// and the amount of percentage that should be taken into account before the progress bar reached the end.
    /// </para>
    /// <para>
    /// See the first example below for some more information on split progress bars.
    /// </para>
    /// <para>
    /// When the last item is not yet complete and the end progress is still unclear, like when
    /// loading an unknown number of files, the third and fourth method can be used which is
    /// like the first two, but instead of 100% using an asymptotic curve ending at
    /// approximately 100%. This way the user is notified of continuous progress.
    /// </para>
    /// <para>
    /// Overview:
    /// <list type="bullet">
    /// <item>
    /// <description>Calculate progress:                  currentValue,  endValue</description>
    /// </item>
    /// <item>
    /// <description>Calculate progress (split):          partStart, partTotal, currentValue,  endValue</description>
    /// </item>
    /// <item>
    /// <description>Calculate progress (asymptotic):     currentValue,  endValue</description>
    /// </item>
    /// <item>
    /// <description>Calculate progress (split, asymptotic):  partStart, partTotal, currentValue,  endValue</description>
    /// </item>
    /// </list>
    /// </para>
    /// </summary>
    /// <example>
    /// This example illustrates a simple progress report for the following example: First we verify a given item,
    /// and then we update it. Where verifying the item should take until 20% progress, and updating should assure another 80%.
    /// <code>
    /// // Start progress
    /// InvokeProgressChanged(0);
    /// RunVerifier();
    /// InvokeProgressChanged(20);
    /// RunUploader();
    /// InvokeProgressChanged(100);
    /// 
    /// // Shows the progress percentage in the console window
    /// void InvokeProgressChanged(double progress)
    /// {
    ///   double roundedPercentage = Math.Round(progress, 1);
    ///   Console.WriteLine("Progress: {0}%", roundedPercentage);
    /// }
    /// 
    /// // Verifier runs from 0 to 20% progress
    /// void RunVerifier()
    /// {
    ///   for (int i = 0; i &lt;= 100; ++i)
    ///   {
    ///     InvokeProgressChanged(ProgressCalculator.CalculateProgress(0.0, 20.0, i, 100));
    ///   }
    /// }
    /// 
    /// // Uploader runs from 20% to 100% progress
    /// void RunUploader()
    /// {
    ///   for (int i = 0; i &lt;= 50; ++i)
    ///   {
    ///     InvokeProgressChanged(ProgressCalculator.CalculateProgress(20.0, 80.0, i, 50));
    ///   }
    /// }
    /// </code>
    /// </example>
    public static class ProgressCalculator
    {
        /// <summary>
        /// Calculates progress where <i>currentValue</i> is the current completed work and
        /// <i>endValue</i> is the total amount of work to be done.
        /// <para>
        /// An example of a progress calculation using integers: if progress is 50 and endProgress is 100,
        /// the percentage returned is 50.
        /// </para>
        /// </summary>
        /// <example>
        /// <code>
        /// // Let us take the example that we have verified 25 out of 100 items
        /// double progress = ProgressCalculator.CalculateProgress(25, 100);
        /// Assert.AreEqual(25.0, progress);
        /// </code>
        /// </example>
        /// <remarks>
        /// Returns for example 10.5 if progress is 21 and endProgress is 200
        /// </remarks>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateProgress(long currentValue, long endValue)
        {
            return CalculateProgress((double)currentValue, (double)endValue);
        }

        /// <summary>
        /// Calculates progress where <i>currentValue</i> is the current completed work and
        /// <i>endValue</i> is the total amount of work to be done.
        /// </summary>
        /// <example>
        /// <code>
        /// // Let us take the example that we have verified 25 out of 100 items
        /// double progress = ProgressCalculator.CalculateProgress(25.0, 100.0);
        /// Assert.AreEqual(25.0, progress);
        /// </code>
        /// </example>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateProgress(double currentValue, double endValue)
        {
            if (currentValue < 0.0)
            {
                throw new ArgumentOutOfRangeException("currentValue", "Parameter currentValue should be larger than or equal to 0");
            }
            else if (currentValue > endValue)
            {
                throw new ArgumentOutOfRangeException("currentValue", "Parameter currentValue should be less than or equal to parameter endValue");
            }

            // An endValue of 0 with currentValue 0 is complete (100); e.g. 21 of 200 gives 10.5.
            return endValue == 0.0 ? 100.0 : currentValue * 100 / endValue;
        }

        /// <summary>
        /// Calculates progress where <i>currentValue</i> is the current completed work, <i>endValue</i> is the total
        /// amount of work to be done and <i>partTotalPercentage</i> is the total percentage (including) of the progress
        /// bar that this operation should take.
        /// <para>
        /// For example if the progress bar should run from 0% to 20%, the percentage part of progress that should be
        /// taken into account, is 20%
        /// </para>
        /// </summary>
        /// <example>
        /// <code>
        /// // Let us take the example that we have verified 25 out of 100 items
        /// double progress = ProgressCalculator.CalculateProgress(0.0, 25.0, 25, 100);
        /// Assert.AreEqual(6.25, progress);
        /// 
        /// progress = ProgressCalculator.CalculateProgress(0.0, 25.0, 50, 200);
        /// Assert.AreEqual(6.25, progress);
        /// 
        /// // And push 80% be done in 100 seconds, and we are 5 seconds further
        /// progress = ProgressCalculator.CalculateProgress(20.0, 80.0, 5, 100);
        /// Assert.AreEqual(24.0, progress);
        /// </code>
        /// </example>
        /// <param name="partStartPercentage">Starting position of this part</param>
        /// <param name="partTotalPercentage">Percentage complete within the parts</param>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done</param>
        /// <returns>Total progress</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateProgress(double partStartPercentage, double partTotalPercentage, long currentValue, long endValue)
        {
            return CalculateProgress(partStartPercentage, partTotalPercentage, (double)currentValue, (double)endValue);
        }

        /// <summary>
        /// Calculates progress where <i>currentValue</i> is the current completed work, <i>endValue</i> is the total
        /// amount of work to be done and <i>partTotalPercentage</i> is the total percentage (including) of the progress
        /// bar that this operation should take.
        /// <para>
        /// For example if the progress bar should run from 0% to 20%, the percentage part of progress that should be
        /// taken into account, is 20%
        /// </para>
        /// </summary>
        /// <example>
        /// <code>
        /// // Let us take the example that we have verified 25 out of 100 items
        /// double progress = ProgressCalculator.CalculateProgress(0.0, 25.0, 25.0, 100.0);
        /// Assert.AreEqual(6.25, progress);
        /// 
        /// progress = ProgressCalculator.CalculateProgress(0.0, 25.0, 50.0, 200.0);
        /// Assert.AreEqual(6.25, progress);
        /// 
        /// // And push 80% be done in 100 seconds, and we are 5 seconds further
        /// progress = ProgressCalculator.CalculateProgress(20.0, 80.0, 5.0, 100.0);
        /// Assert.AreEqual(24.0, progress);
        /// </code>
        /// </example>
        /// <param name="partStartPercentage">Starting position of this part</param>
        /// <param name="partTotalPercentage">Percentage complete within the parts</param>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done</param>
        /// <returns>Total progress</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateProgress(double partStartPercentage, double partTotalPercentage, double currentValue, double endValue)
        {
            return CalculateTotalProgress(CalculateProgress(currentValue, endValue),
                                          partStartPercentage, partTotalPercentage);
        }

        /// <summary>
        /// Asymptotically calculates progress where <i>currentValue</i> is the current
        /// completed work and <i>endValue</i> is the total amount of work to be done.
        /// <para>
        /// Asymptotic progress is progress that uses an asymptotic function to end
        /// at approximately 100%. This is useful for when the total progress cannot
        /// be calculated as a percentage of total progress, i.e. you could still
        /// add large chunks of work while deploying.
        /// </para>
        /// </summary>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done (asymptotically approximated)</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateAsymptoticProgress(long currentValue, long endValue)
        {
            return CalculateAsymptoticProgress((double)currentValue, (double)endValue);
        }

        /// <summary>
        /// Asymptotically calculates progress where <i>currentValue</i> is the current
        /// completed work and <i>endValue</i> is the total amount of work to be done.
        /// <para>
        /// Asymptotic progress is progress that uses an asymptotic function to end
        /// at approximately 100%. This is useful for when the total progress cannot
        /// be calculated as a percentage of total progress, i.e. you could still
        /// add large chunks of work while deploying.
        /// </para>
        /// </summary>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done (asymptotically approximated)</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateAsymptoticProgress(double currentValue, double endValue)
        {
            if (currentValue < 0.0)
            {
                throw new ArgumentOutOfRangeException("currentValue", "Parameter currentValue should be larger than or equal to 0");
            }
            else if (currentValue > endValue)
            {
                throw new ArgumentOutOfRangeException("currentValue", "Parameter currentValue should be less than or equal to parameter endValue");
            }

            double progress = 100.0;

            // Only draw the progress curve if we haven't reached 100% yet
            if (currentValue < endValue)
            {
                // Curvature of the drop-off of the curve
                // A smaller number will immediately make the progress hit a number,
                // whereas a larger number will make the progress hit 99% at the end.
                // The number 5 works fine for 99%.
                double curvature = 5 / endValue;
                double asymptote = (1 - Math.Exp(-curvature * currentValue));

                progress = 100 * asymptote; // convert to percentage
            }

            return progress;
        }

        /// <summary>
        /// Asymptotically calculates progress where <i>currentValue</i> is the current
        /// completed work and <i>endValue</i> is the total amount of work to be done.
        /// <para>
        /// Asymptotic progress is progress that uses an asymptotic function to end
        /// at approximately 100%. This is useful for when the total progress cannot
        /// be calculated as a percentage of total progress, i.e. you could still
        /// add large chunks of work while deploying.
        /// </para>
        /// </summary>
        /// <param name="partStartPercentage">Starting position of this part</param>
        /// <param name="partTotalPercentage">Percentage complete within the parts</param>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done (asymptotically approximated)</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateAsymptoticProgress(double partStartPercentage, double partTotalPercentage, long currentValue, long endValue)
        {
            return CalculateAsymptoticProgress(partStartPercentage, partTotalPercentage, (double)currentValue, (double)endValue);
        }

        /// <summary>
        /// Asymptotically calculates progress where <i>currentValue</i> is the current
        /// completed work and <i>endValue</i> is the total amount of work to be done.
        /// <para>
        /// Asymptotic progress is progress that uses an asymptotic function to end
        /// at approximately 100%. This is useful for when the total progress cannot
        /// be calculated as a percentage of total progress, i.e. you could still
        /// add large chunks of work while deploying.
        /// </para>
        /// </summary>
        /// <example>
        /// <code>
        /// int progressTotal = 50;
        /// for (int progressPart = 1; progressPart &lt;= progressTotal; ++progressPart)
        /// {
        ///   double progress = ProgressCalculator.CalculateAsymptoticProgress(50.0, 50.0, progressPart, progressTotal);
        ///   double progressRounded = Math.Round(progress, 1);
        ///   Console.WriteLine("Progress: {0}%, raw: {1}", progressRounded, progress);
        /// }
        /// </code>
        /// </example>
        /// <param name="partStartPercentage">Starting position of this part</param>
        /// <param name="partTotalPercentage">Percentage complete within the parts (asymptotically approximated)</param>
        /// <param name="currentValue">Current completed work</param>
        /// <param name="endValue">End value of work to be done (asymptotically approximated)</param>
        /// <returns>Percentage complete</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>currentValue</i> is smaller than 0 or when <i>currentValue</i> larger then <i>endValue</i>.</exception>
        public static double CalculateAsymptoticProgress(double partStartPercentage, double partTotalPercentage, double currentValue, double endValue)
        {
            return CalculateTotalProgress(CalculateAsymptoticProgress(currentValue, endValue),
                                          partStartPercentage, partTotalPercentage);
        }

        /// <summary>
        /// Calculates the total progress based on the part percentage and the percentages in between.
        /// <para>
        /// For example when the progress bar shows our part from 0% to 20% and calculated progress within
        /// that part was 50%, this is actually 10% of the total job: 50% of 20% = 10%
        /// </para>
        /// </summary>
        /// <param name="partPercentage">Part percentage, usually 0 to 100%</param>
        /// <param name="partStartPercentage">Starting point of the part on the progress bar</param>
        /// <param name="partTotalPercentage">Total percentage the part will take with respect of the progress bar</param>
        /// <returns>The calculated percentage, slightly recalculated using the parameter percentages</returns>
        /// <exception cref="ArgumentOutOfRangeException">Thrown when <i>partStartPercentage</i> or <i>partTotalPercentage</i>
        /// are larger then 100% or lower then 0%</exception>
        /// <exception cref="ArgumentException">Thrown when the combined value of <i>partStartPercentage</i> and
        /// <i>partTotalPercentage</i> is larger then 100%</exception>
        private static double CalculateTotalProgress(double partPercentage, double partStartPercentage, double partTotalPercentage)
        {
            // Ranges are checked before scaling, so a result never exceeds start plus total, at
            // most 100.
            if (partStartPercentage < 0.0 || partStartPercentage > 100.0)
            {
                throw new ArgumentOutOfRangeException("partStartPercentage", "Parameter partStartPercentage should be a between (and including) 0 and 100");
            }
            else if (partTotalPercentage < 0.0 || partTotalPercentage > 100.0)
            {
                throw new ArgumentOutOfRangeException("partTotalPercentage", "Parameter partTotalPercentage should be a between (and including) 0 and 100");
            }
            else if (partStartPercentage + partTotalPercentage > 100.0)
            {
                throw new ArgumentException("The sum of parameters partStartPercentage and partTotalPercentage should be less than or equal to 100");
            }

            // Scales into the part's share, then offsets; e.g. 50 within a part starting at 20
            // spanning 80 gives 60.
            partPercentage *= partTotalPercentage / 100; // the percentage that is part of this part
            partPercentage += partStartPercentage;       // plus the parts we have already completed

            return partPercentage;
        }
    }
}
