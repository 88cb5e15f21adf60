using System.Windows;

namespace DSPControllerUI
{
    /// <summary>
    /// Payload of LoadControl's LoadParameter event: the sweep request and whether it starts or stops
    /// the test (the newer form of 001 LoadControl's LoadParameterEventArgs).
    /// </summary>
    public class LoadParameterEventArgs : RoutedEventArgs
    {
        public MSWEEPMEASUREREQUEST sweep;
        public bool start;

        public LoadParameterEventArgs(RoutedEvent e) : base(e) { }
    }

    /// <summary>Payload of the LoadrangeParameter and ResetLoadmeasParameter events: the load window in Ohm.</summary>
    public class LoadrangeParameterEventArgs : RoutedEventArgs
    {
        public MLOADRANGE loadrange;

        public LoadrangeParameterEventArgs(RoutedEvent e) : base(e) { }
    }

    /// <summary>Payload of the GainLevel event: the sweep generator level in dB.</summary>
    public class GainLevelEventArgs : RoutedEventArgs
    {
        public int idx;

        public GainLevelEventArgs(RoutedEvent e) : base(e) { }
    }

    /// <summary>Payload of the StartFreq event: the sweep start frequency in Hz.</summary>
    public class StartFreqEventArgs : RoutedEventArgs
    {
        public float val;

        public StartFreqEventArgs(RoutedEvent e) : base(e) { }
    }

    /// <summary>Payload of the StopFreq event: the sweep stop frequency in Hz.</summary>
    public class StopFreqEventArgs : RoutedEventArgs
    {
        public float val;

        public StopFreqEventArgs(RoutedEvent e) : base(e) { }
    }
}
