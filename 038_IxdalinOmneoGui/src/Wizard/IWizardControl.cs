namespace Ixdalin.Omneo.Gui.Wizard
{
	/// <summary>
	/// One step of a wizard shown by <see cref="WizardForm"/>.
	/// </summary>
	public interface IWizardControl
	{
		bool NextEnabled { get; }

		bool BackEnabled { get; }

		/// <summary>True for the last step: the next button then reads "Finish".</summary>
		bool HasFinishButton { get; }

		/// <summary>Title of the wizard form while this step shows.</summary>
		string DialogText { get; }
	}
}
