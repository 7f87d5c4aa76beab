/*
 * Swaps a pending update file into place in the application's base directory and starts the new
 * program. Main picks the target file name, either from the first argument after a five-second
 * pause or the fixed name "4000", and Aggiorna does the swap.
 */
namespace FidUpdate;

[global::Microsoft.VisualBasic.CompilerServices.StandardModule]
internal sealed class Module1
{
	[global::System.STAThread]
	public static void Main(string[]? args)
	{
		if (args.Length > 0)
		{
			global::System.Threading.Thread.Sleep(5000);
			Aggiorna(args[0]);
		}
		else
		{
			Aggiorna("4000");
		}
	}

	private static void Aggiorna(string sw)
	{
		// Nothing changes unless ifid.upd exists.
		if (!global::System.IO.File.Exists(global::System.AppDomain.CurrentDomain.BaseDirectory + "/ifid.upd"))
		{
			return;
		}
		if (global::System.IO.File.Exists(global::System.AppDomain.CurrentDomain.BaseDirectory + "/ifid.old"))
		{
			global::System.IO.File.Delete(global::System.AppDomain.CurrentDomain.BaseDirectory + "/ifid.old");
		}
		// The current file becomes ifid.old before ifid.upd takes its name, so the previous copy
		// is kept beside the new one.
		global::System.IO.File.Move(global::System.AppDomain.CurrentDomain.BaseDirectory + sw, global::System.AppDomain.CurrentDomain.BaseDirectory + "/ifid.old");
		global::System.IO.File.Move(global::System.AppDomain.CurrentDomain.BaseDirectory + "/ifid.upd", global::System.AppDomain.CurrentDomain.BaseDirectory + "/" + sw);
		global::System.Diagnostics.Process.Start(global::System.AppDomain.CurrentDomain.BaseDirectory + "/" + sw, "");
	}
}
