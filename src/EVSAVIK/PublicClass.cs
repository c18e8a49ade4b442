/*
 * Small helpers for text encoding, numeric checks, local file storage and density-specific image
 * names. The file helpers go through PCLStorage's local storage and do nothing when it is null.
 * App.OnStart uses WriteTextFile to seed Config.xml.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using PCLStorage;

namespace EVSAVIK
{
	public static class PublicClass
	{
		public static string Base64Code(byte[] s, bool IsEncode = true)
		{
			if (IsEncode)
			{
				return Convert.ToBase64String(s);
			}
			else
			{
				byte[] ss = Convert.FromBase64String(System.Text.Encoding.UTF32.GetString(s));
				return System.Text.Encoding.UTF8.GetString(ss);
			}
		}
		public static bool IsNumeric(string str)
		{
			double f;

			if (double.TryParse(str, out f))
			{
				return true;
			}
			else
			{
				return false;
			}
		}
		/// <summary>
		/// Percent-encodes every UTF-8 byte, letters included, in lower-case hex: "a b" becomes
		/// "%61%20%62".
		/// </summary>
		public static string UrlEncode(string str)
		{
			StringBuilder strBuilder = new StringBuilder();
			byte[] byStr = System.Text.Encoding.UTF8.GetBytes(str);
			for (int i = 0; i < byStr.Length; i++)
			{
				strBuilder.Append("%" + byStr[i].ToString("x2"));
			}

			return (strBuilder.ToString());
		}

		/// <summary>
		/// Reports failure by returning the exception rather than throwing it. Null means the file
		/// was written, or that local storage is missing and nothing was written. An existing file
		/// is replaced.
		/// </summary>
		public static async Task<Exception> WriteTextFile(string sFile, string sContext)
		{
			try
			{
				IFileSystem pw = FileSystem.Current;
				if (!LocalStorageExists()) return null;
				string filePath = Path.GetDirectoryName(sFile);
				string fileName = Path.GetFileName(sFile);
				IFolder folder = await pw.LocalStorage.GetFolderAsync(filePath);
				IFile file = await folder.CreateFileAsync(fileName, CreationCollisionOption.ReplaceExisting);
				await file.WriteAllTextAsync(sContext);
			}
			catch (Exception ex)
			{
				return ex;
			}
			return null;
		}

		/// <summary>
		/// Returns "" when local storage is missing. The folder part of the path is created if
		/// absent before the file is opened.
		/// </summary>
		public static async Task<string> ReadTextFile(string sFile)
		{
			if (!LocalStorageExists()) return "";
			IFolder folder = FileSystem.Current.LocalStorage;
			string FilePath = Path.GetDirectoryName(sFile);
			string fileName = Path.GetFileName(sFile);
			var Mfolder = await folder.CreateFolderAsync(FilePath, CreationCollisionOption.OpenIfExists);
			if (Mfolder == null) return "";
			IFile file = await Mfolder.GetFileAsync(fileName);
			return await file.ReadAllTextAsync();
		}


		public static bool LocalStorageExists()
		{
			if (FileSystem.Current.LocalStorage == null)
			{ return false; }
			return true;
		}

		/// <summary>
		/// True for int, string, double, float and long only.
		/// </summary>
		public static bool IsNotObjecType(Type t)
		{
			if (t == typeof(int) || t == typeof(string) || t == typeof(double) || t == typeof(float) || t == typeof(long))
			{ return true; }
			return false;
		}

		public static string GetURLIcon(string sURL)
		{
			string sImage = sURL;
			int i = sImage.LastIndexOf('.');
			if (i == -1) return sImage;
			string s = "";
			if (DefineClass.DeviceDPI >= DefineClass.DisplayMetricsDensity.High) s = "@2x";
			if (DefineClass.DeviceDPI >= DefineClass.DisplayMetricsDensity.Xxhigh) s = "@3x";
			sImage = sImage.Substring(0, i) + s + sImage.Substring(i);
			return sImage;
		}
	}
}
