/*
 * Provides a module-level Settings property that returns whatever MySettings.Default holds on each
 * read; the module keeps no state of its own.
 */
namespace FidUpdate.My;

#pragma warning disable CS1573
#pragma warning disable CS8981

[global::Microsoft.VisualBasic.CompilerServices.StandardModule]
[global::System.Diagnostics.DebuggerNonUserCode]
[global::Microsoft.VisualBasic.HideModuleName]
internal sealed class MySettingsProperty
{
	[global::System.ComponentModel.Design.HelpKeyword("My.Settings")]
	internal static global::FidUpdate.My.MySettings Settings
	{
		get
		{
			return global::FidUpdate.My.MySettings.Default;
		}
	}
}
