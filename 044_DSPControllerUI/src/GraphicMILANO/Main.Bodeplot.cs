namespace GraphicMILANO
{
    public partial class Main
    {
        /// <summary>
        /// The borrowed 011 Bodeplot reaches the crossover view through its main window
        /// (Bodeplot.SetAllDelays). GraphicMILANO shows no crossover view, so this stays null.
        /// </summary>
        public DSPControllerUI.XOverWindow xoverwindow;
    }
}
