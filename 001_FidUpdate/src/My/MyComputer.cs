/*
 * Exposes the Visual Basic Computer services through an internal subclass that adds nothing beyond
 * a parameterless constructor and is hidden from editor listings.
 */
namespace FidUpdate.My;

#pragma warning disable CS1573
#pragma warning disable CS8981

[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
[global::System.CodeDom.Compiler.GeneratedCode("MyTemplate", "8.0.0.0")]
internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
{
	[global::System.Diagnostics.DebuggerHidden]
	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	public MyComputer()
	{
	}
}
