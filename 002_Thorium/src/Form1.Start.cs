using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
namespace Thorium
{
	public partial class Form1
	{
		private const float RootThree = 1.732050807568877f;
		private const float IRThree = 1 / RootThree;
		private const float dTX = 1f / 128;
		private const float dTY = 1f / 64;
		private const int MX = 39;
		private const int MY = 29;
		private const int MM = 255;
		private const int GX = 16;
		private const int GY = 16;
		private const int NUMVERTICESFORMAP = 28380;
		private const int NUMPRIMITIVESFORMAP = NUMVERTICESFORMAP / 3;
		private const int WINDSMAX = 3;
		
		bool Running;
		Device D9;
		PresentParameters PsPms;
		VertexBuffer MapVxB;
		VertexBuffer DownVxB;
		PrimitiveType PrT;
		string[, , ] Map = new string[MX + 1, MY + 1, MM + 1];
		int[, ] WorldMapIndex = new int[GX + 1, GY + 1];
		int MapID;
		Point SGV;
		int[] WindLeft = new int[WINDSMAX + 1];
		bool WindsEnabled;
		float Ts;
		int DepthMark;
		bool HasDepth;
		string AreaName;
		
		public Form1()
		{
			InitializeComponent();
		}
		
		[STAThread]
		static void Main()
		{
			Application.Run(new Form1());
		}
		
		/// <summary>
		/// Runs once the window is on screen: creates the device, loads the world and its maps,
		/// applies the start screen's properties and builds its terrain, then draws it until Running
		/// is cleared.
		/// </summary>
		private void Form1_Shown(object sender, EventArgs e)
		{
			try
			{
				PsPms = new PresentParameters();
				SetPresentParams(PsPms);
				D9 = new Device(0, DeviceType.Hardware, this, CreateFlags.SoftwareVertexProcessing, PsPms);
				PrT = PrimitiveType.TriangleList;
				MapVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed);
				LoadWorld(Application.StartupPath + "\\files\\globedat.txt");
				for (int i = 0; i <= MM; i++)
				{
					LoadMap(Application.StartupPath + "\\files\\" + i.ToString() + ".txt", i);
				}
				SGV = new Point(0, 2);
				MapApplyProperties();
				SetMapVertexBufferData(MapVxB, D9, MapID);
				Running = true;
				while (Running)
				{
					D9.Clear(ClearFlags.ZBuffer | ClearFlags.Target, Color.SeaGreen, 1, 0);
					D9.BeginScene();
					D9.VertexFormat = CustomVertex.PositionNormalTextured.Format;
					if (HasDepth)
					{
						D9.SetStreamSource(0, DownVxB, 0);
						D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP);
					}
					D9.SetStreamSource(0, MapVxB, 0);
					D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP);
					D9.EndScene();
					D9.Present();
					Application.DoEvents();
				}
				D9.Dispose();
			}
			finally
			{
				this.Close();
			}
		}
		
		/// <summary>
		/// Height of a tile of the current map, from its first character; unlisted codes give 0.
		/// </summary>
		private float MapHeight(int X, int Y)
		{
			switch (Map[X, Y, MapID][0])
			{
				case 'Y': case '?':
					return 8;
				case 'P': case '(': case ')': case '*': case '+': case ',': case '/': case '1': case '$': case 'R': case 'T':
					return 32;
				case '2':
					return -8;
				case 'a': case 'b': case 'c': case 'd': case 'e': case 'f': case 'g': case 'h': case 'i': case 'j': case 'k': case 'l': case 'm': case 'n': case '4':
					return 1;
				case ';':
					return -12;
				default:
					return 0;
			}
		}
		
		private Vector3 GetNormal(Vector3 A, Vector3 B, Vector3 C)
		{
			return Vector3.Cross(Vector3.Subtract(B, A), Vector3.Subtract(C, A));
		}
		
		/// <summary>
		/// Gives the three vertices of each triangle of a triangle list the same unit normal.
		/// </summary>
		private void NormalizeTriangles(ref CustomVertex.PositionNormalTextured[] vs, PrimitiveType PrT)
		{
			if (PrT == PrimitiveType.TriangleList)
			{
				for (int X = 2; X <= vs.GetUpperBound(0); X += 3)
				{
					Vector3 Norm = GetNormal(vs[X - 2].Position, vs[X - 1].Position, vs[X].Position);
					Norm.Normalize();
					vs[X - 2].Normal = Norm;
					vs[X - 1].Normal = Norm;
					vs[X].Normal = Norm;
				}
			}
		}
		
		/// <summary>
		/// Reads 17 lines of 17 map indices; value T of line P is the map at column T, row P.
		/// </summary>
		private void LoadWorld(string FN)
		{
			System.IO.StreamReader Str = new System.IO.StreamReader(FN);
			for (int P = 0; P <= GY; P++)
			{
				string[] s = Str.ReadLine().Split(new char[] {' '});
				for (int T = 0; T <= GX; T++)
				{
					WorldMapIndex[T, P] = int.Parse(s[T]);
				}
			}
			Str.Close();
		}
		
		/// <summary>
		/// Reads 30 lines of 40 cells into map MI. A cell is one character, or a "?" or "!" followed
		/// by text up to an "@", which is not kept.
		/// </summary>
		private void LoadMap(string FN, int MI)
		{
			System.IO.StreamReader sr = new System.IO.StreamReader(FN);
			int Pos1;
			int Pos2;
			char ch;
			for (int y = 0; y <= MY; y++)
			{
				string st = sr.ReadLine();
				Pos1 = 0;
				for (int x = 0; x <= MX; x++)
				{
					ch = st[Pos1];
					if (ch == '?' || ch == '!')
					{
						Pos2 = st.IndexOf('@', Pos1) - Pos1;
						Map[x, y, MI] = st.Substring(Pos1, Pos2);
						Pos1 += 1 + Pos2;
					}
					else
					{
						Map[x, y, MI] = st.Substring(Pos1, 1);
						Pos1 += 1;
					}
				}
			}
			sr.Close();
		}
	}
}
