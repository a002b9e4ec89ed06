// STAND-IN: a plain replacement for Managed DirectX 9 (Microsoft.DirectX, Direct3D, Direct3DX's
// TextureLoader and AudioVideoPlayback), which no package registry serves. It holds only the
// members that Quadrill and Thorium call. Drawing draws nothing and sound plays nothing, but what
// the game reads back is real: vertex buffers lock to their own typed arrays, vector and matrix
// functions compute, Present keeps a 60 Hz pace like a device in step with the screen, and
// textures and tracks open their files, so a missing one fails.
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace Microsoft.DirectX
{
	public class DirectXException : Exception
	{
		public DirectXException(string message) : base(message) { }
	}

	public struct Vector3
	{
		public float X, Y, Z;

		public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }

		public static Vector3 Subtract(Vector3 a, Vector3 b) { return new Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }

		public static Vector3 Cross(Vector3 a, Vector3 b)
		{
			return new Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
		}

		internal static float Dot(Vector3 a, Vector3 b) { return a.X * b.X + a.Y * b.Y + a.Z * b.Z; }

		public void Normalize()
		{
			float length = (float) Math.Sqrt(Dot(this, this));
			if (length > 0) { X /= length; Y /= length; Z /= length; }
		}
	}

	/// <summary>Row-vector 4x4 matrix, as Direct3D uses.</summary>
	public struct Matrix
	{
		public float M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44;

		public static Matrix Identity
		{
			get { return Scaling(1, 1, 1); }
		}

		public static Matrix Translation(float x, float y, float z)
		{
			Matrix m = Identity;
			m.M41 = x; m.M42 = y; m.M43 = z;
			return m;
		}

		public static Matrix Scaling(float x, float y, float z)
		{
			return new Matrix { M11 = x, M22 = y, M33 = z, M44 = 1 };
		}

		public static Matrix Multiply(Matrix a, Matrix b)
		{
			float[,] l = a.ToArray(), r = b.ToArray(), p = new float[4, 4];
			for (int i = 0; i < 4; i++)
				for (int j = 0; j < 4; j++)
					for (int k = 0; k < 4; k++)
						p[i, j] += l[i, k] * r[k, j];
			return new Matrix
			{
				M11 = p[0, 0], M12 = p[0, 1], M13 = p[0, 2], M14 = p[0, 3],
				M21 = p[1, 0], M22 = p[1, 1], M23 = p[1, 2], M24 = p[1, 3],
				M31 = p[2, 0], M32 = p[2, 1], M33 = p[2, 2], M34 = p[2, 3],
				M41 = p[3, 0], M42 = p[3, 1], M43 = p[3, 2], M44 = p[3, 3]
			};
		}

		public static Matrix PerspectiveFovLH(float fieldOfViewY, float aspectRatio, float znearPlane, float zfarPlane)
		{
			float yScale = (float) (1 / Math.Tan(fieldOfViewY / 2));
			float depth = zfarPlane / (zfarPlane - znearPlane);
			return new Matrix { M11 = yScale / aspectRatio, M22 = yScale, M33 = depth, M34 = 1, M43 = -znearPlane * depth };
		}

		public static Matrix LookAtLH(Vector3 cameraPosition, Vector3 cameraTarget, Vector3 cameraUpVector)
		{
			Vector3 zAxis = Vector3.Subtract(cameraTarget, cameraPosition);
			zAxis.Normalize();
			Vector3 xAxis = Vector3.Cross(cameraUpVector, zAxis);
			xAxis.Normalize();
			Vector3 yAxis = Vector3.Cross(zAxis, xAxis);
			return new Matrix
			{
				M11 = xAxis.X, M12 = yAxis.X, M13 = zAxis.X,
				M21 = xAxis.Y, M22 = yAxis.Y, M23 = zAxis.Y,
				M31 = xAxis.Z, M32 = yAxis.Z, M33 = zAxis.Z,
				M41 = -Vector3.Dot(xAxis, cameraPosition), M42 = -Vector3.Dot(yAxis, cameraPosition), M43 = -Vector3.Dot(zAxis, cameraPosition), M44 = 1
			};
		}

		private float[,] ToArray()
		{
			return new float[,] { { M11, M12, M13, M14 }, { M21, M22, M23, M24 }, { M31, M32, M33, M34 }, { M41, M42, M43, M44 } };
		}
	}

	internal static class FilePaths
	{
		/// <summary>Opens and closes the named file, so a missing one throws; backslashes become this system's separator.</summary>
		internal static void Open(string fileName)
		{
			File.OpenRead(fileName.Replace('\\', Path.DirectorySeparatorChar)).Close();
		}
	}
}

namespace Microsoft.DirectX.Direct3D
{
	public enum DeviceType { Hardware = 1, Reference = 2 }
	public enum CreateFlags { SoftwareVertexProcessing = 32 }
	public enum Cull { None = 1, Clockwise = 2, CounterClockwise = 3 }
	public enum Blend { SourceAlpha = 5, InvSourceAlpha = 6 }
	public enum FogMode { None = 0, Linear = 3 }
	public enum Usage { None = 0, WriteOnly = 8 }
	public enum Pool { Default = 0, Managed = 1 }
	public enum LockFlags { None = 0 }
	public enum Format { Unknown = 0 }
	public enum Filter { None = 1 }
	public enum LightType { Point = 1 }
	public enum SwapEffect { Discard = 1 }
	public enum DepthFormat { D16 = 80 }
	public enum PrimitiveType { PointList = 1, LineList = 2, LineStrip = 3, TriangleList = 4, TriangleStrip = 5, TriangleFan = 6 }
	[Flags] public enum ClearFlags { Target = 1, ZBuffer = 2 }
	[Flags] public enum VertexFormats { Position = 2, Transformed = 4, Normal = 16, Diffuse = 64, Texture1 = 256 }

	public class PresentParameters
	{
		public Control DeviceWindow;
		public bool Windowed;
		public SwapEffect SwapEffect;
		public bool EnableAutoDepthStencil;
		public DepthFormat AutoDepthStencilFormat;
	}

	public struct Material
	{
		public Color Ambient { get; set; }
		public Color Diffuse { get; set; }
	}

	public class Light
	{
		public LightType Type { get; set; }
		public Vector3 Position { get; set; }
		public float Range { get; set; }
		public Color Diffuse { get; set; }
		public bool Enabled { get; set; }
	}

	public class LightsCollection
	{
		private readonly Light[] lights = new Light[8];

		public Light this[int index]
		{
			get { return lights[index] ?? (lights[index] = new Light()); }
		}
	}

	public class Transforms
	{
		public Matrix World { get; set; }
		public Matrix View { get; set; }
		public Matrix Projection { get; set; }
	}

	public class RenderStateManager
	{
		public Cull CullMode { get; set; }
		public bool ZBufferEnable { get; set; }
		public bool Lighting { get; set; }
		public Color Ambient { get; set; }
		public bool AlphaBlendEnable { get; set; }
		public Blend SourceBlend { get; set; }
		public Blend DestinationBlend { get; set; }
		public Color FogColor { get; set; }
		public float FogStart { get; set; }
		public float FogEnd { get; set; }
		public FogMode FogTableMode { get; set; }
		public bool FogEnable { get; set; }
	}

	public class Device : IDisposable
	{
		private static readonly Stopwatch Clock = Stopwatch.StartNew();
		private static readonly long FrameTicks = Stopwatch.Frequency / 60;

		/// <summary>
		/// Every argument is ignored, so any adapter, window or parameters succeed here; the real
		/// constructor creates a Direct3D device for the given adapter and window and throws when
		/// it cannot.
		/// </summary>
		public Device(int adapter, DeviceType deviceType, Control renderWindow, CreateFlags behaviorFlags, params PresentParameters[] presentationParameters)
		{
			Lights = new LightsCollection();
			Transform = new Transforms();
			RenderState = new RenderStateManager();
		}

		public LightsCollection Lights { get; private set; }
		public Transforms Transform { get; private set; }
		public RenderStateManager RenderState { get; private set; }
		public VertexFormats VertexFormat { get; set; }
		public Material Material { get; set; }

		public void Clear(ClearFlags flags, Color color, float zdepth, int stencil) { }
		public void BeginScene() { }
		public void EndScene() { }
		public void SetTexture(int stage, Texture texture) { }
		public void SetStreamSource(int streamNumber, VertexBuffer streamData, int offsetInBytes) { }
		public void DrawPrimitives(PrimitiveType primitiveType, int startVertex, int primitiveCount) { }

		/// <summary>Returns at the next 1/60 s boundary, as a device presenting in step with a 60 Hz screen.</summary>
		public void Present()
		{
			long now = Clock.ElapsedTicks;
			long next = (now / FrameTicks + 1) * FrameTicks;
			Thread.Sleep(TimeSpan.FromTicks((next - now) * TimeSpan.TicksPerSecond / Stopwatch.Frequency + 1));
		}

		public void Dispose() { }
	}

	public class VertexBuffer : IDisposable
	{
		private readonly Array vertices;

		/// <summary>
		/// Only the vertex type and count are used; device, usage, format and pool are ignored,
		/// whereas the real buffer is created on the given device.
		/// </summary>
		public VertexBuffer(Type typeVertexType, int numVerts, Device device, Usage usage, VertexFormats vertexFormat, Pool pool)
		{
			vertices = Array.CreateInstance(typeVertexType, numVerts);
		}

		/// <summary>The buffer's own vertex array, so what is written stays for later locks.</summary>
		public Array Lock(int offsetToLock, LockFlags flags) { return vertices; }
		public void Unlock() { }
		public void Dispose() { }
	}

	public class Texture : IDisposable
	{
		public void Dispose() { }
	}

	public static class TextureLoader
	{
		/// <summary>
		/// Only checks that the file opens; the real loader also decodes the image and creates a
		/// texture of the requested size and format, so a file that is not a readable image fails
		/// there but not here.
		/// </summary>
		public static Texture FromFile(Device device, string srcFile, int width, int height, int mipLevels, Usage usage, Format format, Pool pool, Filter filter, Filter mipFilter, int colorKey)
		{
			FilePaths.Open(srcFile);
			return new Texture();
		}
	}

	public class CustomVertex
	{
		public struct PositionNormalTextured
		{
			public const VertexFormats Format = VertexFormats.Position | VertexFormats.Normal | VertexFormats.Texture1;
			public const int StrideSize = 32;
			public float X, Y, Z, Nx, Ny, Nz, Tu, Tv;

			public PositionNormalTextured(float xvalue, float yvalue, float zvalue, float nxvalue, float nyvalue, float nzvalue, float u, float v)
			{
				X = xvalue; Y = yvalue; Z = zvalue; Nx = nxvalue; Ny = nyvalue; Nz = nzvalue; Tu = u; Tv = v;
			}

			public Vector3 Position
			{
				get { return new Vector3(X, Y, Z); }
				set { X = value.X; Y = value.Y; Z = value.Z; }
			}

			public Vector3 Normal
			{
				get { return new Vector3(Nx, Ny, Nz); }
				set { Nx = value.X; Ny = value.Y; Nz = value.Z; }
			}
		}

		public struct TransformedColoredTextured
		{
			public const VertexFormats Format = VertexFormats.Transformed | VertexFormats.Diffuse | VertexFormats.Texture1;
			public float X, Y, Z, Rhw;
			public int Color;
			public float Tu, Tv;

			public TransformedColoredTextured(float xvalue, float yvalue, float zvalue, float rhwvalue, int c, float u, float v)
			{
				X = xvalue; Y = yvalue; Z = zvalue; Rhw = rhwvalue; Color = c; Tu = u; Tv = v;
			}
		}
	}
}

namespace Microsoft.DirectX.AudioVideoPlayback
{
	public class Audio : IDisposable
	{
		public Audio(string fileName)
		{
			FilePaths.Open(fileName);
		}

		public void Play() { }
		public void Stop() { }
		public void Dispose() { }
	}
}
