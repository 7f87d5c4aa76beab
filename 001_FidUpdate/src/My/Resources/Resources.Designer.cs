namespace FidUpdate.My.Resources;

[global::System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
[global::System.Diagnostics.DebuggerNonUserCode]
[global::Microsoft.VisualBasic.HideModuleName]
[global::Microsoft.VisualBasic.CompilerServices.StandardModule]
internal sealed class Resources
{
	private static global::System.Resources.ResourceManager? resourceMan;

	private static global::System.Globalization.CultureInfo? resourceCulture;

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
	internal static global::System.Resources.ResourceManager ResourceManager
	{
		get
		{
			if (object.ReferenceEquals(resourceMan, null))
			{
				resourceMan = new global::System.Resources.ResourceManager("FidUpdate.Resources", typeof(global::FidUpdate.My.Resources.Resources).Assembly);
			}
			return resourceMan;
		}
	}

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
	internal static global::System.Globalization.CultureInfo? Culture
	{
		get
		{
			return resourceCulture;
		}
		set
		{
			resourceCulture = value;
		}
	}
}
