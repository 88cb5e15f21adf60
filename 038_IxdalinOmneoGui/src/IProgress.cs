namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Progress sink handed to the worker function that a <see cref="ProgressForm"/> runs.
	/// </summary>
	public interface IProgress
	{
		/// <summary>Marks the work as done and closes the progress display.</summary>
		void Ready();

		/// <summary>Shows a last text, then closes the progress display.</summary>
		void Ready( string txt );

		/// <summary>Sets the text of the current action.</summary>
		void SetAction( string action );

		/// <summary>Text currently shown.</summary>
		string ErrorText { get; }

		/// <summary>True once the user aborted.</summary>
		bool Aborted { get; }

		/// <summary>Result of the worker function.</summary>
		object ReturnValue { get; set; }
	}

	/// <summary>
	/// Worker function run by a <see cref="ProgressForm"/> on its own thread.
	/// </summary>
	public delegate void ThWorkerFunction( IProgress progress, object[] args );
}
