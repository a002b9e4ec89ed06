namespace Thorium
{
	partial class Form1
	{
		private void InitializeComponent()
		{
			this.ClientSize = new System.Drawing.Size(800, 600);
			this.Name = "Form1";
			this.Text = "Form1";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.Form1_Closing);
			this.Shown += new System.EventHandler(this.Form1_Shown);
		}
	}
}
