namespace FidUpdate.My;

#pragma warning disable CS1573
#pragma warning disable CS8981

/// <summary>
/// The part's own settings class; it declares no setting, and My.Settings hands out its one
/// synchronized instance.
/// </summary>
[global::System.Runtime.CompilerServices.CompilerGenerated]
[global::System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0")]
[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
{
	private static readonly global::FidUpdate.My.MySettings defaultInstance = (global::FidUpdate.My.MySettings)global::System.Configuration.SettingsBase.Synchronized(new global::FidUpdate.My.MySettings());

	public static global::FidUpdate.My.MySettings Default
	{
		get
		{
			return defaultInstance;
		}
	}
}
