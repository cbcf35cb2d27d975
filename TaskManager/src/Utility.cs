/*
 * Static helpers for the monitor services: emptiness checks, creating an object from a type-name
 * string that may carry an assembly name, watching for writes to .config files, and reading the
 * application domain's base directory and configuration file. MonitorServiceEntry uses
 * CreateObject to turn a configured type string into a service instance.
 */
using System;
using System.IO;
using System.Collections;
using System.Reflection;

namespace TaskManager
{
	/// <summary>
	/// 实用程序类，提供一系列静态方法
	/// </summary>
	public sealed class Utility
	{
		/// <summary>
		///  禁止外部创建实例
		/// </summary>
		private Utility(){}
		
		/// <summary>
		/// 判断字符串是否为空,当值为null或Length等于0
		/// </summary>
		/// <param name="text">字符串</param>
		/// <returns>返回是否为空</returns>
		public static bool IsEmpty(string text)
		{
			return text == null || text.Length == 0;
		}
		
		/// <summary>
		/// 判断集合对像是否等于空,当对像为null或Count等于0
		/// </summary>
		/// <param name="coll">集合对像</param>
		/// <returns>返回是否为空</returns>
		public static bool IsEmpty(ICollection coll)
		{
			return coll == null || coll.Count == 0;
		}
		
		/// <summary>
		/// 利用反射根据参数创建对像
		/// </summary>
		/// <param name="typeName">
		/// 要创建对像的类型名称,如果引用外部类制必须包含程序集名称,无引用建议指定
		/// 命名空间名称
		/// </param>
		/// <returns>返回创建的对像，创建出错则返回null</returns>
		/// <remarks>
		/// 通过反对创建的对像，必须包含无参构造，若创建指定类型对像需要参数,推荐使用
		/// Activator或Assembly类的方法来创建
		/// </remarks>
		public static object CreateObject(string typeName)
		{
			object result = null;
			// 如果类型名称为空,则返回null
			if(!IsEmpty(typeName))
			{
				// 分割程序集名称和类型名称,它分为是两部分
				string[] objTypes = typeName.Split(',');

				Type objType = null;

				// The comma count picks the format: 2 parts is "Type, Assembly", 5 is a type plus
				// a full assembly name; any other count leaves assemblyName empty, so the whole
				// string goes to Type.GetType.
				int len = objTypes.Length;
				
				// 程序集名称
				string assemblyName = String.Empty;
				
				if(len == 2)
				{
					typeName	  = objTypes[0];
					assemblyName = objTypes[1];
				}
				else if(len == 5)
				{
					typeName = objTypes[0];
					// Parts 1 to 4 are trimmed and rejoined with commas, so "Ns.T, Asm, Version=x,
					// Culture=neutral, PublicKeyToken=null" yields the type "Ns.T" and the
					// assembly "Asm,Version=x,Culture=neutral,PublicKeyToken=null".
					for(int i = 1; i < 5; i ++)
					{
						if(i > 1)
						{
							assemblyName += ",";
						}
						assemblyName += objTypes[i].Trim();
					}
				}
				
				// 如果程序集名称不空，则应用Assembly来创建
				if(!IsEmpty(assemblyName))
				{
					assemblyName = assemblyName.Trim();
					// Assembly.Load throws when the assembly can't be found, so this path surfaces
					// an exception instead of a null result.
					Assembly asb = Assembly.Load(assemblyName);

					if(asb != null && !IsEmpty(typeName))
					{
						typeName = typeName.Trim();
						// throwOnError is false and ignoreCase is true, so an unknown type name
						// gives null and letter case doesn't matter.
						objType = asb.GetType(typeName, false, true);
					}
				}
				else if(!IsEmpty(typeName))
				{
					// 若不指定程序集名称，则应用Type的GetType方法创建实例，此方法
					// 无法创建外部程序集的类型
					typeName = typeName.Trim();
					// Without an assembly name, Type.GetType looks only in the calling assembly
					// and mscorlib.
					objType = Type.GetType(typeName, false, true);
				}

				// 若获取类型成功，则直接调用Activator的静态方法创建实例
				if(objType != null)
				{
					// The type needs a public parameterless constructor, or CreateInstance throws.
					result = Activator.CreateInstance(objType);
				}
			}				
			
			// 返回创建对像，若未创建则返回null
			return result;
		}
		
		/// <summary>
		/// 创建配置文件改动观察器
		/// </summary>
		/// <param name="configPath">配置文件所在路径</param>
		/// <param name="configFileChanged">配置文件修改时处理函数</param>
		/// <returns></returns>
		public static FileSystemWatcher CreateConfigWatcher(string configPath, FileSystemEventHandler configFileChanged)
		{
			// Only LastWrite changes to files matching *.config in this directory raise Changed;
			// raising starts before the watcher is returned.
			FileSystemWatcher watcher = new FileSystemWatcher(configPath);
			// 观察器观察的更改类型：修改时间
			watcher.NotifyFilter = NotifyFilters.LastWrite;
			// 只观察配置文件
			watcher.Filter = "*.config";
			// 设置修改时处理函数
			watcher.Changed += configFileChanged;
			// 开始观察
			watcher.EnableRaisingEvents = true;
			
			return watcher;
		}
		
		/// <summary>
		/// 获取配置文件路径,带反斜线
		/// </summary>
		/// <returns>返回末尾带反斜线的配置文件路径</returns>
		public static string GetConfigPath()
		{
			return AppDomain.CurrentDomain.BaseDirectory;
		}
		
		/// <summary>
		/// 配置文件全名,包含路径
		/// </summary>
		/// <returns>返回配置文件全名,包含路径</returns>
		public static string GetConfigFullFileName()
		{
			return AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
		}
		
		/// <summary>
		/// 获取配置文件名称,不包含路径
		/// </summary>
		/// <returns>返回配置文件名称,不包含路径</returns>
		public static string GetConfigFileName()
		{
			string configFile = GetConfigFullFileName();
			// A null or empty name is returned unchanged.
			if(configFile != null && configFile.Length > 0)
			{
				configFile = Path.GetFileName(configFile);
			}
			
			return configFile;
		}
	}
}
