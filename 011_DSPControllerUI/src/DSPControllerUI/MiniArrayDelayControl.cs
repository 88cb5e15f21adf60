namespace DSPControllerUI
{
  /// <summary>
  /// The line-array delay tile of the signal flow: the MiniDelayControl bound to the line-array
  /// delays (Format "LINEARRAYDELAY", pasted with CMD.LINEARRAYDELAY).
  /// </summary>
  public class MiniArrayDelayControl : MiniDelayControl
  {
    public MiniArrayDelayControl()
    {
      Format = "LINEARRAYDELAY";
    }
  }
}
