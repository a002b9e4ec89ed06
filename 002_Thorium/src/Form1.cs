/*
 * Sets up per-map state for the game window and builds the Direct3D terrain mesh.
 * MapApplyProperties reads the current map number from the world index and picks the area name and
 * tileset row Ts. For maps that sit over another map, it builds a second vertex buffer for the
 * lower map through SetMapVertexBufferData, then records wind columns from '&' cells.
 * SetMapVertexBufferData turns the character grid Map into triangles: four per cell for the top
 * surface, plus wall quads toward the right and lower neighbours. Because Ts shifts every texture
 * V coordinate, Ts must be set before the buffer is filled. SetPresentParams and the closing
 * handler configure the device window and stop the main loop.
 */
using System.Windows.Forms;
using System;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
namespace Thorium
{
	public partial class Form1 : System.Windows.Forms.Form
	{
		private void MapApplyProperties()
		{
			int I, J;
			int WindCount = 0;
			// MapID indexes the third dimension of Map and drives every choice below; it is read
			// from WorldMapIndex at the SGV grid position.
			MapID = WorldMapIndex[SGV.X, SGV.Y];
			// All four wind slots are reset to -400 before the scan at the end refills them from
			// '&' cells, so a map with fewer markers leaves the remaining slots at -400.
			WindLeft[0] = -400;
			WindLeft[1] = -400;
			WindLeft[2] = -400;
			WindLeft[3] = -400;
			// A lower layer built for an earlier map is released once a new one replaces it.
			VertexBuffer OldDownVxB = DownVxB;
			// Each case sets AreaName and Ts, and Ts must be set here before
			// SetMapVertexBufferData runs because it offsets every V coordinate by 0.0625 * Ts.
			// Cases that assign neither HasDepth nor WindsEnabled leave the values from the
			// previously applied map in place.
			switch (MapID)
			{
				case 0: case 1: case 2: case 3: case 4: case 5: case 6: case 7: case 8: // Initializa Field
					AreaName = "Initializa Field";
					Ts = 0;
					break;
				case 9: case 10: case 11: case 12: case 13: case 14: case 15: case 16: case 17: case 18: case 19: case 20: case 21: // Alvadoro
					AreaName = "Alvadoro City";
					Ts = 0;
					if (MapID == 19)
					{
						HasDepth = true;
						DepthMark = 21;
						// The lower layer uses the same vertex count and format as the main map
						// buffer, in the managed pool, so it is filled once here and drawn from
						// then on.
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 22: case 23: case 24: case 25: case 26: case 27: // Cereal Forest
					AreaName = "Cereal Forest";
					Ts = 9;
					if (MapID == 25)
					{
						HasDepth = true;
						// Map 25 lies over map 24.
						DepthMark = 24;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 28: case 29: case 30: case 31: case 32: case 33: case 34: case 35: case 36: case 37: // Jungilitis
					AreaName = "Jungilitis, Large Tropical Jungle";
					Ts = 9;
					break;
				case 38: case 39: // Impasse
					AreaName = "The Impasse";
					Ts = 8;
					break;
				case 40: case 41: case 42: case 43: case 44: case 45: case 46: case 47: case 48: case 49: case 50: case 51: case 52: case 53: case 54: // Backsla Port
					AreaName = "Backsla Port and Mauasom Prison-Maze";
					Ts = 4;
					if (MapID == 50)
					{
						HasDepth = true;
						DepthMark = 47;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 55: case 56: case 57: case 58: case 59: case 60: case 61: case 62: case 63: case 64: case 65: case 66: // Entae City
					AreaName = "Entae City";
					Ts = 10;
					break;
				case 67: case 68: case 69: case 70: case 71: case 72: case 73: case 74: case 75: case 79: // Tunnels of the Plagua, Waquaqum, Mauasom
					AreaName = "Sauraqia and Tunnel of the Plague";
					Ts = 11;
					break;
				case 76: case 77: case 78: // Plague Mountain
					AreaName = "Sauraqia and Tunnel of the Plague";
					Ts = 5;
					break;
				case 80: case 81: case 82: case 83: case 84: case 85: case 86: case 87: case 88: case 89: case 90: case 91: case 92: case 93: case 94: case 95: // Wai Change City
					AreaName = "Wai Change City";
					Ts = 0;
					break;
				case 96: case 97: case 98: case 99: case 100: case 101: // Shirle Eye Mountain
					AreaName = "Shirle Eye Mountain Cataract";
					Ts = 10;
					break;
				case 102: case 103: case 104: case 105: case 106: case 107: case 108: case 109: case 110: case 111: case 112: case 113: case 114: case 115: case 116: case 117: case 118: case 119: case 120: case 121: case 122: case 123: case 124: case 125: case 126: case 127: // Wontikhau City
					AreaName = "Wontikhau City";
					Ts = 4;
					// Maps 124 to 127 lie over maps 114 to 117; for example 126 - 10 gives
					// DepthMark 116.
					if (MapID >= 124 && MapID <= 127)
					{
						HasDepth = true;
						DepthMark = MapID - 10;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else if (MapID == 118)
					{
						HasDepth = true;
						DepthMark = 109;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 128: case 129: case 130: case 131: case 132: case 133: case 134: // Repulz Forest
					AreaName = "Repulz Forest";
					Ts = 9;
					break;
				case 135: case 136: case 137: case 138: case 139: case 140: case 141: case 142: case 143: case 144: case 145: case 146: case 147: case 148: case 149: // New City of Protycsureil
					AreaName = "City of Protycsureil";
					Ts = 11;
					// Maps 148 and 149 lie over 146 and 147 and also turn winds on; every other
					// map of this area turns winds off.
					if (MapID == 148 || MapID == 149)
					{
						WindsEnabled = true;
						HasDepth = true;
						DepthMark = MapID - 2;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
					{
						HasDepth = false;
						WindsEnabled = false;
					}
					break;
				case 150: case 151: case 152: case 153: case 154: case 155: case 156: case 157: case 158: case 159: case 160: case 161: case 162: // Idealwhile
					AreaName = "Town of Idealwhile and the Pethrifield";
					Ts = 1;
					break;
				case 163: case 164: case 165: case 166: case 167: case 168: case 169: // Petrifield
					AreaName = "Town of Idealwhile and the Pethrifield";
					Ts = 5;
					break;
				case 170: case 171: case 172: case 173: case 174: case 175: case 176: case 177: case 178: case 179: case 180: case 181: case 182: case 183: // Victarialo
					AreaName = "Victarialo Mountain";
					Ts = 0;
					// The offset goes both ways in this area: 174 and 175 lie over 172 and 173,
					// while 177 and 178 lie over 178 and 179 (177 + 1 = 178).
					if (MapID == 174 || MapID == 175)
					{
						HasDepth = true;
						DepthMark = MapID - 2;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else if (MapID == 177 || MapID == 178)
					{
						HasDepth = true;
						DepthMark = MapID + 1;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 184: case 185: // Incog Valley
					AreaName = "Incog Valley";
					WindsEnabled = true;
					Ts = 0;
					if (MapID == 185)
					{
						HasDepth = true;
						DepthMark = 186;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 186: case 187: case 188: case 189: case 190: // Incog Ravine
					AreaName = "Incog Ravine";
					WindsEnabled = false;
					HasDepth = false;
					Ts = 5;
					break;
				case 191: case 192: case 193: case 194: // Aufreuder Jungle
					AreaName = "Aufreuder Jungle";
					Ts = 9;
					break;
				case 195: case 196: case 197: // Aufreuder Beach
					AreaName = "Aufreuder Beach";
					Ts = 1;
					break;
				case 198: case 199: case 200: case 201: case 202: case 203: case 204: case 205: case 206: case 207: case 208: case 209: case 210: // Basicilia
					AreaName = "Basicilia Mining Town";
					Ts = 7;
					break;
				case 211: case 212: case 213: case 214: case 215: case 216: case 217: case 218: case 219: case 220: case 221: case 222: case 223: case 224: case 225: case 226: // Cryolith
					AreaName = "Cryolith Canyon";
					Ts = 7;
					// Maps 219 to 226 lie over 211 to 218 (for example 222 - 8 = 214); winds are
					// on for the whole canyon either way.
					if (MapID >= 219 && MapID <= 226)
					{
						HasDepth = true;
						WindsEnabled = true;
						DepthMark = MapID - 8;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
					{
						HasDepth = false;
						WindsEnabled = true;
					}
					break;
				case 227: case 228: case 229: case 230: case 231: case 232: case 233: case 234: case 235: case 236: case 237: case 238: case 239: case 240: case 241: case 242: case 243: case 244: case 245: case 246: case 247: case 248: case 249: case 250: case 251: case 252: // Concluzion Tunnel
					AreaName = "Concluzion Tunnel";
					Ts = 12;
					WindsEnabled = true;
					// Maps 236 to 252 lie over 227 to 243; for example 240 - 9 gives 231.
					if (MapID >= 236 && MapID <= 252)
					{
						HasDepth = true;
						DepthMark = MapID - 9;
						DownVxB = new VertexBuffer(typeof(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1, Pool.Managed);
						SetMapVertexBufferData(DownVxB, D9, DepthMark);
					}
					else
						HasDepth = false;
					break;
				case 253: case 254: case 255: // New Jeff City
					AreaName = "New Jeff City";
					Ts = 0;
					WindsEnabled = false;
					HasDepth = false;
					break;
			}
			// When the new map has no lower layer, DownVxB is not reassigned, so OldDownVxB equals
			// it and the buffer is kept.
			if (OldDownVxB != null && OldDownVxB != DownVxB)
				OldDownVxB.Dispose();
			// Scans the whole grid row by row, with MX and MY inclusive, and stores the X position
			// of each '&' cell in the next WindLeft slot. That position is the cell index times
			// 20, the cell width used by the mesh, so a marker at column 7 gives 140.
			J = 0;
			do
			{
				I = 0;
				do
				{
					if (Map[I, J, MapID][0] == '&')
					{
						WindLeft[WindCount] = I * 20;
						WindCount += 1;
					}
					I += 1;
				}
				while (I <= MX);
				J += 1;
			}
			while (J <= MY);
		}
		/// <summary>
		/// Because e.Cancel takes the value of Running, the first close request while the loop runs
		/// is cancelled, and a later close after Running is false goes through.
		/// </summary>
		private void Form1_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Stops the main loop; the device is not touched here. While the loop runs, the close
			// waits for the loop to end and close the form outside DoEvents, where Mono's message
			// loop sees it.
			e.Cancel = Running;
			Running = false; //tell main loop to stop
		}
		/// <summary>
		/// Fills the caller's PresentParameters for a windowed device on this form. Discard lets
		/// the driver drop back buffer contents after each present, and the 16-bit depth-stencil
		/// surface is created automatically with the device.
		/// </summary>
		private void SetPresentParams(PresentParameters PP)
		{
			PP.DeviceWindow = this;
			PP.Windowed = true;
			PP.SwapEffect = SwapEffect.Discard;
			PP.EnableAutoDepthStencil = true;
			PP.AutoDepthStencilFormat = DepthFormat.D16;
		}
		/// <summary>
		/// Writes the whole terrain for map MI into vxbf in one lock. Each cell gets 12 top-surface
		/// vertices, then 6 for a wall to the right neighbour when X &lt; MX and 6 for a wall to
		/// the lower neighbour when Y &lt; MY. An inner cell therefore takes 24 vertices, a
		/// last-column or last-row cell 18, and the corner cell 12, and the buffer must hold that
		/// total.
		/// </summary>
		private void SetMapVertexBufferData(VertexBuffer vxbf, Device D9, int MI)
		{
			int I;
			int X; //X grid coordinate
			int Y; //Y grid coordinate
			int StructCounter = 0;
			float HX = 0;
			float UVY;
			float UVX;
			float K;
			float L;
			float LV;
			float SavedK = 0;
			// Holds whether the last right-hand neighbour examined was dirt/sand. It is only
			// updated while X < MX, so it is cleared at the start of each row.
			bool SpaceBridge = false;
			// The locked array is filled and post-processed in place, and it stays in use until
			// Unlock at the end, so every write must come before that call.
			var Mesh = (CustomVertex.PositionNormalTextured[]) vxbf.Lock(0, LockFlags.None);
			char Code;
			Y = 0;
			do
			{
				X = 0;
				SpaceBridge = false;
				do
				{
					Code = Map[X, Y, MI][0];
					// The tile's place in the atlas comes from its character code: the column is
					// code mod 64 and the row is code div 64, each step two texel widths dTX or
					// heights dTY. For '3' (code 51) that is column 51 of row 0.
					UVX = (System.Convert.ToInt32(Code) % 64) * (dTX * 2); //Tv and Tu of texture
					UVY = (System.Convert.ToInt32(Code) / 64) * (dTY * 2);
					// HX is this cell's height; the wall code below compares each neighbour's
					// height K with it.
					HX = MapHeight(X, Y);
					// Dirt and sand lift the top-left and top-right corners by 2 and the centre by
					// 1, so those tiles bulge above their base height.
					if (Code == '3' || Code == '5') // dirt/sand
					{
						// Vertex 0 is the top-left corner; Tv adds 0.0625 * Ts to pick the tileset
						// band, so for example Ts 9 adds 0.5625.
						Mesh[StructCounter] = new CustomVertex.PositionNormalTextured(X * 20, Y * 20, HX + 2, - IRThree, - IRThree, IRThree, UVX, 0 + 0.0625f * Ts + UVY);
					}
					else if (SpaceBridge && Code == '4')
					{
						Mesh[StructCounter] = new CustomVertex.PositionNormalTextured(X * 20, Y * 20, HX + 2, - IRThree, - IRThree, IRThree, UVX, 0 + 0.0625f * Ts + UVY);
					}
					else
					{
						Mesh[StructCounter] = new CustomVertex.PositionNormalTextured(X * 20, Y * 20, HX, - IRThree, - IRThree, IRThree, UVX, 0 + 0.0625f * Ts + UVY);
					}
					// Vertex 1 is the cell centre, offset by dTX and dTY from the tile origin,
					// with a straight-up normal.
					if (Code == '3' || Code == '5') // dirt/sand
					{
						Mesh[StructCounter + 1] = new CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, HX + 1, 0, 0, 1, UVX + dTX, dTY + 0.0625f * Ts + UVY);
					}
					else if (SpaceBridge && Code == '4')
					{
						Mesh[StructCounter + 1] = new CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, HX + 1, 0, 0, 1, UVX + dTX, dTY + 0.0625f * Ts + UVY);
					}
					else
					{
						Mesh[StructCounter + 1] = new CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, HX, 0, 0, 1, UVX + dTX, dTY + 0.0625f * Ts + UVY);
					}
					// Vertex 2 is the bottom-left corner; 0.03125 is the V offset of the tile's
					// lower edge.
					Mesh[StructCounter + 2] = new CustomVertex.PositionNormalTextured(X * 20, Y * 20 + 20, HX, - IRThree, IRThree, IRThree, UVX, (0.03125f) + 0.0625f * Ts + UVY);
					// Vertex 3 is the top-right corner.
					if (Code == '3' || Code == '5') // dirt/sand
					{
						Mesh[StructCounter + 3] = new CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, HX + 2, IRThree, - IRThree, IRThree, UVX + dTX + dTX, 0 + 0.0625f * Ts + UVY);
					}
					else if (SpaceBridge && Code == '4')
					{
						Mesh[StructCounter + 3] = new CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, HX + 2, IRThree, - IRThree, IRThree, UVX + dTX + dTX, 0 + 0.0625f * Ts + UVY);
					}
					else
					{
						Mesh[StructCounter + 3] = new CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, HX, IRThree, - IRThree, IRThree, UVX + dTX + dTX, 0 + 0.0625f * Ts + UVY);
					}
					// The remaining slots repeat corners around the centre to form four triangles:
					// (0,1,2), (3,1,0), (6,1,3) and (2,1,6), where vertex 6 is the bottom-right
					// corner.
					Mesh[StructCounter + 4] = Mesh[StructCounter + 1];
					Mesh[StructCounter + 5] = Mesh[StructCounter];
					Mesh[StructCounter + 6] = new CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20+20, HX, IRThree, IRThree, IRThree, UVX + dTX + dTX, (0.03125f) + 0.0625f * Ts + UVY);
					Mesh[StructCounter + 7] = Mesh[StructCounter + 1];
					Mesh[StructCounter + 8] = Mesh[StructCounter + 3];
					Mesh[StructCounter + 9] = Mesh[StructCounter + 2];
					Mesh[StructCounter + 10] = Mesh[StructCounter + 1];
					Mesh[StructCounter + 11] = Mesh[StructCounter + 6];
					// After this step, StructCounter - 9 is the top-right corner, StructCounter -
					// 6 the bottom-right and StructCounter - 10 the bottom-left of the cell just
					// written; the wall code copies them by these offsets.
					StructCounter += 12;
					// The right-hand wall joins this cell's right edge to the neighbour's height
					// K.
					if (X < MX)
					{
						Code = Map[X + 1, Y, MI][0];
						K = MapHeight(X + 1, Y);
						// SpaceBridge is set here for the next cell along the row, since it reads
						// the same code that the next iteration will read as its own.
						switch (Code)
						{
							case '3': case '5':
								SpaceBridge = true;
								break;
							default:
								SpaceBridge = false;
								break;
						}
						// When the neighbour is not higher, the wall hangs from this cell's right
						// edge down to K and keeps this tile's texture, with its lower corners
						// moved to the left texture edge UVX.
						if (K <= HX) // normal mode
						{
							Mesh[StructCounter] = Mesh[StructCounter - 9];
							Mesh[StructCounter + 1] = Mesh[StructCounter - 9];
							Mesh[StructCounter + 1].Z = K;
							Mesh[StructCounter + 1].Tu = UVX;
							Mesh[StructCounter + 2] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 3] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 3].Z = K;
							Mesh[StructCounter + 3].Tu = UVX;
							Mesh[StructCounter + 4] = Mesh[StructCounter + 2];
							Mesh[StructCounter + 5] = Mesh[StructCounter + 1];
						}
						else
						{
							// When the neighbour is higher, the wall takes the neighbour's tile,
							// with L and LV computed the same way as UVX and UVY.
							L = (System.Convert.ToInt32(Code) % 64) * (dTX * 2);
							LV = (System.Convert.ToInt32(Code) / 64) * (dTY * 2);
							Mesh[StructCounter] = Mesh[StructCounter - 9];
							Mesh[StructCounter].Tu = L + dTX + dTX;
							Mesh[StructCounter].Tv = 0 + 0.0625f * Ts + LV;
							// A dirt or sand neighbour stands 2 higher at its top corners, so the
							// upper wall vertex follows it to K + 2.
							if (SpaceBridge)
							{
								Mesh[StructCounter + 1] = Mesh[StructCounter - 9];
								Mesh[StructCounter + 1].Z = K + 2;
								Mesh[StructCounter + 1].Tu = L;
								Mesh[StructCounter + 1].Tv = 0 + 0.0625f * Ts + LV;
							}
							else
							{
								Mesh[StructCounter + 1] = Mesh[StructCounter - 9];
								Mesh[StructCounter + 1].Z = K;
								Mesh[StructCounter + 1].Tu = L;
								Mesh[StructCounter + 1].Tv = 0 + 0.0625f * Ts + LV;
							}
							Mesh[StructCounter + 2] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 2].Tu = (L + dTX + dTX);
							Mesh[StructCounter + 2].Tv = (0.03125f) + 0.0625f * Ts + LV;
							Mesh[StructCounter + 3] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 3].Z = K;
							Mesh[StructCounter + 3].Tu = L;
							Mesh[StructCounter + 3].Tv = (0.03125f) + 0.0625f * Ts + LV;
							Mesh[StructCounter + 4] = Mesh[StructCounter + 2];
							Mesh[StructCounter + 5] = Mesh[StructCounter + 1];
						}
						// With both walls present, the right wall takes slots 0 to 5 and the lower
						// wall slots 6 to 11 of a 12-vertex block, and the block is counted once
						// at the end.
						if (Y < MY)
						{
							Code = Map[X, Y + 1, MI][0];
							K = MapHeight(X, Y + 1);
							// Dirt and sand neighbours are compared at K + 2 to match their raised
							// corners. For example, a sand neighbour at height 4 beside a cell at
							// 5 gives 6, which takes the second branch.
							if (Code == '3' || Code == '5') // dirt/sand
							{
								SavedK = K;
								K = K + 2;
							}
							// Unlike the right wall's test, this one is strict, so equal heights
							// go to the second branch here.
							if (K < HX)
							{
								// The lower wall hangs from the bottom-left and bottom-right
								// corners down to K, with this tile's top-row texture coordinates
								// on its lower edge.
								Mesh[StructCounter + 6] = Mesh[StructCounter - 10];
								Mesh[StructCounter + 7] = Mesh[StructCounter - 6];
								Mesh[StructCounter + 8] = Mesh[StructCounter - 10];
								Mesh[StructCounter + 8].Z = K;
								Mesh[StructCounter + 8].Tv = 0 + 0.0625f * Ts + UVY;
								Mesh[StructCounter + 8].Tu = UVX;
								Mesh[StructCounter + 9] = Mesh[StructCounter - 6];
								Mesh[StructCounter + 9].Z = K;
								Mesh[StructCounter + 9].Tv = 0 + 0.0625f * Ts + UVY;
								Mesh[StructCounter + 9].Tu = UVX + dTX + dTX;
								Mesh[StructCounter + 10] = Mesh[StructCounter + 8];
								Mesh[StructCounter + 11] = Mesh[StructCounter + 7];
							}
							else
							{
								// A neighbour at equal or greater height lends its tile to the
								// wall: the upper edge takes the tile's bottom V (0.03125) and the
								// lower edge its top V.
								L = (System.Convert.ToInt32(Code) % 64) * (dTX * 2);
								LV = (System.Convert.ToInt32(Code) / 64) * (dTY * 2);
								Mesh[StructCounter + 6] = Mesh[StructCounter - 10];
								Mesh[StructCounter + 6].Tu = L;
								Mesh[StructCounter + 6].Tv = (0.03125f) + 0.0625f * Ts + LV;
								Mesh[StructCounter + 7] = Mesh[StructCounter - 6];
								Mesh[StructCounter + 7].Tu = L + dTX + dTX;
								Mesh[StructCounter + 7].Tv = (0.03125f) + 0.0625f * Ts + LV;
								Mesh[StructCounter + 8] = Mesh[StructCounter - 10];
								Mesh[StructCounter + 8].Z = K;
								Mesh[StructCounter + 8].Tv = 0 + 0.0625f * Ts + LV;
								Mesh[StructCounter + 8].Tu = L;
								Mesh[StructCounter + 9] = Mesh[StructCounter - 6];
								Mesh[StructCounter + 9].Z = K;
								Mesh[StructCounter + 9].Tv = 0 + 0.0625f * Ts + LV;
								Mesh[StructCounter + 9].Tu = L + dTX + dTX;
								Mesh[StructCounter + 10] = Mesh[StructCounter + 8];
								Mesh[StructCounter + 11] = Mesh[StructCounter + 7];
							}
							// K goes back to the neighbour's unraised height.
							if (Code == '3' || Code == '5') // dirt/sand
								K = SavedK;
							StructCounter = StructCounter + 12;
						}
						else
						{
							// Last row: only the right wall was written, so the block is 6
							// vertices.
							StructCounter = StructCounter + 6;
						}
					}
					else if (Y < MY)
					{
						// Last column: only the lower wall exists. It is built as in the branch
						// above but in slots 0 to 5, with StructCounter - 10 and - 6 again naming
						// the bottom-left and bottom-right corners.
						Code = Map[X, Y + 1, MI][0];
						K = MapHeight(X, Y + 1);
						if (Code == '3' || Code == '5') // dirt/sand
							K = K + 2;
						if (K < HX)
						{
							Mesh[StructCounter] = Mesh[StructCounter - 10];
							Mesh[StructCounter + 1] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 2] = Mesh[StructCounter - 10];
							Mesh[StructCounter + 2].Z = K;
							Mesh[StructCounter + 2].Tv = 0 + 0.0625f * Ts + UVY;
							Mesh[StructCounter + 2].Tu = UVX;
							Mesh[StructCounter + 3] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 3].Z = K;
							Mesh[StructCounter + 3].Tv = 0 + 0.0625f * Ts + UVY;
							Mesh[StructCounter + 3].Tu = UVX + dTX + dTX;
							Mesh[StructCounter + 4] = Mesh[StructCounter + 2];
							Mesh[StructCounter + 5] = Mesh[StructCounter + 1];
						}
						else
						{
							L = (System.Convert.ToInt32(Code) % 64) * (dTX * 2);
							LV = (System.Convert.ToInt32(Code) / 64) * (dTY * 2);
							Mesh[StructCounter] = Mesh[StructCounter - 10];
							Mesh[StructCounter].Tu = L;
							Mesh[StructCounter].Tv = (0.03125f) + 0.0625f * Ts + LV;
							Mesh[StructCounter + 1] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 1].Tu = L + dTX + dTX;
							Mesh[StructCounter + 1].Tv = (0.03125f) + 0.0625f * Ts + LV;
							Mesh[StructCounter + 2] = Mesh[StructCounter - 10];
							Mesh[StructCounter + 2].Z = K;
							Mesh[StructCounter + 2].Tv = 0 + 0.0625f * Ts + LV;
							Mesh[StructCounter + 2].Tu = L;
							Mesh[StructCounter + 3] = Mesh[StructCounter - 6];
							Mesh[StructCounter + 3].Z = K;
							Mesh[StructCounter + 3].Tv = 0 + 0.0625f * Ts + LV;
							Mesh[StructCounter + 3].Tu = L + dTX + dTX;
							Mesh[StructCounter + 4] = Mesh[StructCounter + 2];
							Mesh[StructCounter + 5] = Mesh[StructCounter + 1];
						}
						StructCounter += 6;
					}
					X += 1;
				}
				while (X <= MX);
				// Rows run from 0 to MY inclusive and columns from 0 to MX inclusive, the same
				// bounds the wind scan uses.
				Y += 1;
			}
			while (Y <= MY);
			
			// NormalizeTriangles receives the filled array along with PrT before the buffer is
			// unlocked.
			NormalizeTriangles(ref Mesh, PrT);
			
			vxbf.Unlock();
		}
	}
}
