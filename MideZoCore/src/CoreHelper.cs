using System;
using System.Management;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using EvneNex;
using EvneNex.DB;
using static EvneNex.Repositorio;
using Microsoft.Win32;
using MideZo.Core.Model;
using LinearMonitorCommons;

namespace MideZo.Core
{
	/// <summary>
	///     Pacote de funções de uso geral do Monitor.
	/// </summary>
	public static class CoreHelper
	{
		#region HD

		/// <summary>
		/// Gera o SerialNumber do HD, Cpu ou Placa mãe dependendo da configuracao do ini
		/// </summary>
		/// <param name="gerarChave">Se vai tentar gerar o ServerKey novamente</param>
		public static string SerialHD(bool gerarChave = false)
		{
			var serverKey = "";

			try
			{
                // In cloud mode the monitor service name read from the database is used as the
                // key, and no hardware is queried.
                if(Ini.LinearCloud)
                {
                    serverKey = DBHelper.RecuperaNomeServicoMonitor();
                    return serverKey;
                }

				var monCfg = new MonitorConfig(-1);

				// ServerkeyType selects the source: 0 is the disk serial with fallbacks, 1 the
				// registry guid, 2 the CPU id, 3 the board serial.
				switch (monCfg.ServerkeyType)
				{
					case 0:
						var moSearcher = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive");

						//pega o numero serial do hd
						foreach (var wmi_HD in moSearcher.Get())
						{
							if (wmi_HD["SerialNumber"] != null)
							{
								serverKey = wmi_HD["SerialNumber"].ToString().Trim().Replace(".", "");
								break;
							}
						}

						// A key of three characters or fewer is treated as unusable. The fallbacks
						// try the board, then the CPU, then a new registry guid. Each one records
						// its type, so later calls read that source directly.
						if ((string.IsNullOrWhiteSpace(serverKey) & gerarChave) || serverKey.Length <= 3)
						{
							// placa mae
							serverKey = PlacaMaeID();

							monCfg.SetarServerKeyType(3);

							if (!string.IsNullOrWhiteSpace(serverKey))
								break;
						}

						if ((string.IsNullOrWhiteSpace(serverKey) & gerarChave) || serverKey.Length <= 3)
						{
							serverKey = CpuID();

							monCfg.SetarServerKeyType(2);
							if (!string.IsNullOrWhiteSpace(serverKey))
								break;
						}

						if ((string.IsNullOrWhiteSpace(serverKey) & gerarChave) || serverKey.Length <= 3)
						{
							serverKey = GerarServerKeyRegEdit();
							monCfg.SetarServerKeyType(1);
							
							if (!string.IsNullOrWhiteSpace(serverKey))
								break;
						}

						break;

					case 1:
						var skReg = Registry.LocalMachine.OpenSubKey("Software\\TWService\\SkReg");

						serverKey = skReg.GetValue("guid").ToString();

						break;
					case 2:
						serverKey = CpuID();
						break;
					case 3:
						serverKey = PlacaMaeID();
						break;
				}
			}
			catch (Exception ex)
			{
                // The error is logged and rethrown, so callers still get the exception.
                TrataErro.Excecao(ex);
				throw;
			}

			return serverKey;
		}

		/// <summary>
		/// UniqueId is preferred. ProcessorId is read only when UniqueId comes back empty.
		/// </summary>
		private static string CpuID()
		{
			// Uses first CPU identifier available in order of preference
			// Don't get all identifiers, as it is very time consuming
			var result = identifier("Win32_Processor", "UniqueId");

			if (string.IsNullOrEmpty(result))
			{
				result = identifier("Win32_Processor", "ProcessorId");
			}

			return result.Replace(".", "");
		}

		private static string PlacaMaeID()
		{
			return identifier("Win32_BaseBoard", "SerialNumber").Replace(".", "");
		}

		/// <summary>
		/// Returns the property of the first instance that has a non-null value, or an empty string
		/// if none does. A null value throws in ToString and the catch skips that instance.
		/// </summary>
		private static string identifier(string wmiClass, string wmiProperty)
		{
			string result = "";
			using (ManagementClass mc = new ManagementClass(wmiClass))
			{
				ManagementObjectCollection moc = mc.GetInstances();
				foreach (ManagementObject mo in moc)
				{
					//Only get the first one
					if (String.IsNullOrWhiteSpace(result))
					{
						try
						{
							result = mo[wmiProperty].ToString()
								.Replace(".", "");
							//Will return on the first one we find
							break;
						}
						catch
						{
							// ignored
						}
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Writes a new value under Software\TWService\SkReg in Registry.Users. It is a
		/// 32-hex-digit guid plus the local time in 18 digits, e.g. 32 + 18 = 50 characters. Every
		/// call produces a different value.
		/// </summary>
		private static string GerarServerKeyRegEdit()
		{
			string getuid;
			String sg;

			try
			{
				var sk1 = Registry.Users.OpenSubKey("Software", true);

				sk1.CreateSubKey("TWService");
				sk1 = sk1.OpenSubKey("TWService", true);

				sk1.CreateSubKey("SkReg");
				sk1 = sk1.OpenSubKey("SkReg", true);

				getuid = Guid.NewGuid().ToString().Replace("-", "");
				sg = $"{getuid}{DateTime.Now.ToString("yyyyMMddHHmmssffff")}";

				sk1.SetValue("guid", sg);
			}
			catch (Exception ex)
			{
				DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
				throw;
			}


			return sg;
		}

		/// <summary>
		/// Compares serverKey with the lowercase hex SHA-1 of the current hardware key joined to a
		/// fixed pass-phrase by a hyphen. The 20 hash bytes give 40 hex characters once
		/// BitConverter's hyphens are removed. Any error is logged and reads as not registered.
		/// </summary>
		public static bool ServidorRegistrado(string serverKey)
		{
			try
			{
				// pega o serial number do disk com problema
				var serialNumberDiskProblema = SerialHD();

				var textoRegisterSk = $"{serialNumberDiskProblema}-SK_PASSPHRASE_PLACEHOLDER";
				var inputRegisterSk = Encoding.Default.GetBytes(textoRegisterSk);
				var algoritimo = new SHA1CryptoServiceProvider();
				var hashBytesRegisterSk = algoritimo.ComputeHash(inputRegisterSk);

				//concatenação do serialnumber inserido no hd com a pass-phrase
				var hashStringRegisterSk = BitConverter.ToString(hashBytesRegisterSk);
				hashStringRegisterSk = hashStringRegisterSk.Replace("-", "");

				return serverKey == hashStringRegisterSk.ToLower();
			}
			catch (Exception ex)
			{
				DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
				return false;
			}
		}

		#endregion
	}
}
