using System;
using Ixdalin.Omneo.Gui.Wizard;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// The steps of a wizard, walked by <see cref="WizardForm"/>, which disposes of it.
	/// </summary>
	public interface IWizard : IDisposable
	{
		/// <summary>Title of the wizard form.</summary>
		string DialogText { get; }

		/// <summary>First step.</summary>
		IWizardControl Start { get; }

		/// <summary>Next step, or null when the wizard is done.</summary>
		IWizardControl NextControl { get; }

		/// <summary>Previous step, or null on the first.</summary>
		IWizardControl PreviousControl { get; }

		/// <summary>Result of a finished wizard: OK when true, else Cancel.</summary>
		bool Success { get; }
	}
}
