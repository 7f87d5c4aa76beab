namespace FidUpdate.My;

#pragma warning disable CS1573
#pragma warning disable CS8981

[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
[global::System.CodeDom.Compiler.GeneratedCode("MyTemplate", "8.0.0.0")]
internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase
{
	[global::System.Diagnostics.DebuggerNonUserCode]
	public MyApplication()
	{
	}
}
