using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.DirectX.Direct3D;
using Xunit;
using Vertex = Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Thorium.Tests
{
	public class Form1Tests
	{
		const BindingFlags Members = BindingFlags.Instance | BindingFlags.NonPublic;
		readonly string Folder = Path.Combine(Path.GetTempPath(), "thorium-tests");

		static object Get(Form1 f, string name) { return typeof(Form1).GetField(name, Members).GetValue(f); }
		static void Set(Form1 f, string name, object value) { typeof(Form1).GetField(name, Members).SetValue(f, value); }
		static object Call(Form1 f, string name, params object[] args) { return typeof(Form1).GetMethod(name, Members).Invoke(f, args); }

		/// <summary>A floor of "0" ringed by wall "1", with Cells (x, y, code) written over it.</summary>
		static string[] MapWith(params object[] cells)
		{
			char[][] rows = Enumerable.Range(0, 30).Select(y => (y == 0 || y == 29 ? new string('1', 40) : "1" + new string('0', 38) + "1").ToCharArray()).ToArray();
			for (int i = 0; i < cells.Length; i += 3)
				rows[(int) cells[i + 1]][(int) cells[i]] = (char) cells[i + 2];
			return rows.Select(r => new string(r)).ToArray();
		}

		/// <summary>A form that has not been shown, with a device and the given maps loaded through its own LoadMap.</summary>
		Form1 Loaded(params object[] maps)
		{
			Directory.CreateDirectory(Folder);
			var f = new Form1();
			Set(f, "D9", new Device(0, DeviceType.Hardware, f, CreateFlags.SoftwareVertexProcessing, new PresentParameters()));
			Set(f, "PrT", PrimitiveType.TriangleList);
			for (int i = 0; i < maps.Length; i += 2)
			{
				string file = Path.Combine(Folder, maps[i] + ".txt");
				File.WriteAllLines(file, (string[]) maps[i + 1]);
				Call(f, "LoadMap", file, (int) maps[i]);
			}
			return f;
		}

		static Vertex[] Mesh(Form1 f, int map)
		{
			var vb = new VertexBuffer(typeof(Vertex), 28380, null, Usage.WriteOnly, Vertex.Format, Pool.Managed);
			Call(f, "SetMapVertexBufferData", vb, Get(f, "D9"), map);
			return (Vertex[]) vb.Lock(0, LockFlags.None);
		}

		// A tile (X, Y) off the last row and column starts 24 vertices on from the one before it;
		// a row holds 39 such tiles and an 18-vertex last one.
		static int TileStart(int x, int y) { return y * 954 + x * 24; }

		[Fact]
		public void StartLoadsTheStartScreenAndEndsWhenTheFormCloses()
		{
			var f = new Form1();
			Exception failure = null;
			var closer = new Thread(() =>
			{
				try
				{
					SpinWait.SpinUntil(() => f.IsHandleCreated);
					Assert.True(SpinWait.SpinUntil(() => (bool) f.Invoke(new Func<bool>(() => (bool) Get(f, "Running"))), 10000), "the loop did not start");
					f.Invoke(new Action(() =>
					{
						Assert.Equal(((int[,]) Get(f, "WorldMapIndex"))[0, 2], (int) Get(f, "MapID"));
						Assert.Equal(32f, ((Vertex[]) ((VertexBuffer) Get(f, "MapVxB")).Lock(0, LockFlags.None))[0].Z);
						f.Close();
					}));
				}
				catch (Exception ex)
				{
					failure = ex;
					f.Invoke(new Action(f.Close));
				}
			});
			closer.Start();
			Application.Run(f);
			closer.Join();
			if (failure != null) throw failure;
			Assert.False((bool) Get(f, "Running"));
			Assert.True(f.IsDisposed);
		}

		[Fact]
		public void MapPropertiesGiveRegionTexturesDepthLayerAndWinds()
		{
			string world = Path.Combine(Folder, "globedat.txt");
			Form1 f = Loaded(19, MapWith(), 21, MapWith(1, 1, 'A'), 184, MapWith(5, 3, '&', 12, 7, '&'), 24, MapWith(1, 1, 'B'), 25, MapWith());
			File.WriteAllLines(world, Enumerable.Range(0, 17).Select(y => string.Join(" ", Enumerable.Range(0, 17).Select(x => y == 2 && x == 0 ? "19" : y == 2 && x == 1 ? "184" : y == 2 && x == 2 ? "25" : "0"))));
			Call(f, "LoadWorld", world);

			Set(f, "SGV", new System.Drawing.Point(0, 2));
			Call(f, "MapApplyProperties");
			Assert.Equal(19, Get(f, "MapID"));
			Assert.Equal("Alvadoro City", Get(f, "AreaName"));
			Assert.Equal(0f, Get(f, "Ts"));
			Assert.True((bool) Get(f, "HasDepth"));
			Assert.Equal(21, Get(f, "DepthMark"));
			var down = (Vertex[]) ((VertexBuffer) Get(f, "DownVxB")).Lock(0, LockFlags.None);
			Assert.Equal((65 % 64) * 2f / 128, down[TileStart(1, 1)].Tu, 5);
			Assert.Equal((48 % 64) * 2f / 128, down[TileStart(2, 1)].Tu, 5);

			Set(f, "SGV", new System.Drawing.Point(1, 2));
			Call(f, "MapApplyProperties");
			Assert.Equal("Incog Valley", Get(f, "AreaName"));
			Assert.True((bool) Get(f, "WindsEnabled"));
			Assert.False((bool) Get(f, "HasDepth"));
			Assert.Equal(new[] { 100, 240, -400, -400 }, (int[]) Get(f, "WindLeft"));

			// Map 25 shows map 24 as its lower layer.
			Set(f, "SGV", new System.Drawing.Point(2, 2));
			Call(f, "MapApplyProperties");
			Assert.True((bool) Get(f, "HasDepth"));
			Assert.Equal(24, Get(f, "DepthMark"));
			down = (Vertex[]) ((VertexBuffer) Get(f, "DownVxB")).Lock(0, LockFlags.None);
			Assert.Equal((66 % 64) * 2f / 128, down[TileStart(1, 1)].Tu, 5);
		}

		[Fact]
		public void TerrainMeshHasTileHeightsWallsRaisedEdgesAndUnitNormals()
		{
			Form1 f = Loaded(0, MapWith(2, 1, '1', 5, 1, '3', 8, 1, '2', 39, 5, '3', 0, 6, '4'));
			Vertex[] m = Mesh(f, 0);

			int wall = TileStart(2, 1);
			Assert.All(Enumerable.Range(wall, 12), i => Assert.Equal(32f, m[i].Z));
			Assert.All(Enumerable.Range(TileStart(8, 1), 12), i => Assert.Equal(-8f, m[i].Z));
			// The wall on the right of (1, 1) rises from its floor to the "1" tile; the one on the
			// right of (2, 1) falls back to the floor; between level tiles it has no height.
			Assert.Equal(new[] { 0f, 32f, 0f, 32f }, new[] { m[TileStart(1, 1) + 12].Z, m[TileStart(1, 1) + 13].Z, m[TileStart(1, 1) + 14].Z, m[TileStart(1, 1) + 15].Z });
			Assert.Equal(new[] { 32f, 0f, 32f, 0f }, new[] { m[wall + 12].Z, m[wall + 13].Z, m[wall + 14].Z, m[wall + 15].Z });
			Assert.Equal(m[TileStart(3, 3) + 12].Z, m[TileStart(3, 3) + 13].Z);

			// A "3" tile's top corners stand 2 higher and its centre 1; its bottom edge stays level.
			int raised = TileStart(5, 1);
			Assert.Equal(new[] { 2f, 1f, 0f, 2f, 0f }, new[] { m[raised].Z, m[raised + 1].Z, m[raised + 2].Z, m[raised + 3].Z, m[raised + 6].Z });
			// A "3" ending a row does not lift the "4" tile (height 1) that starts the next.
			Assert.Equal(new[] { 1f, 1f, 1f }, new[] { m[TileStart(0, 6)].Z, m[TileStart(0, 6) + 1].Z, m[TileStart(0, 6) + 3].Z });

			Assert.Equal(0f, m[TileStart(3, 3)].Normal.X, 5);
			Assert.Equal(1f, m[TileStart(3, 3)].Normal.Z, 5);
			for (int i = 0; i < 28380; i += 3)
			{
				var n = m[i].Normal;
				float length = (float) Math.Sqrt(n.X * n.X + n.Y * n.Y + n.Z * n.Z);
				Assert.True(length == 0 || Math.Abs(length - 1) < 1e-5, "normal " + i + " is " + length + " long");
			}
		}
	}
}
