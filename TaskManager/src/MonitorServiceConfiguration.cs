/*
 * Defines the configuration section that lists monitor services. MonitorSettings holds a named
 * collection of MonitorServiceData elements under "monitorServices", and each element keeps its
 * start type, type name, interval and startup arguments as attributes read and written through the
 * configuration element's string indexer. MonitorServiceEntry turns one element into a running
 * service.
 */
using System;
using System.Configuration;
using System.Xml.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;

namespace TaskManager
{
	#region MonitorServiceData
	/// <summary>
	/// 监控任务服务配置数据类
	/// </summary>
	public class MonitorServiceData : NamedConfigurationElement
	{	
		/// <summary>
		/// These names serve both as the ConfigurationProperty attribute names and as the indexer
		/// keys below, so each pair must stay identical.
		/// </summary>
		private const string StartTypeProperty="startType";
		private const string TypeProperty="type";
		private const string IntervalProperty="interval";
		// Startup参数
		private const string StartupArgsProperty="StartupArgs";

		/// <summary>
		/// 监控服务启动方式属性
		/// </summary>
		[ConfigurationProperty(StartTypeProperty, IsRequired=false)]
		public StartType StartType
		{
			get { return (StartType)this[StartTypeProperty]; }
			set { this[StartTypeProperty]=value; }
		}
		
		/// <summary>
		/// 监控服务类型属性
		/// </summary>
		[ConfigurationProperty(TypeProperty, IsRequired=false)]
		public string Type
		{
			get { return (string)this[TypeProperty]; }
			set { this[TypeProperty]=value; }
		}

		/// <summary>
		/// 服务触发事件,单位为秒
		/// </summary>
		[ConfigurationProperty(IntervalProperty, IsRequired=false)]
		public int Interval
		{
			// The value is in seconds; MonitorServiceEntry and MonitorServiceManager.Reload
			// multiply it by 1000 for the timer, so 30 becomes 30000 milliseconds.
			get { return (int)this[IntervalProperty]; }
			set { this[IntervalProperty] = value; }
		}
		
		/// <summary>
		/// 启动参数属性
		/// </summary>
		[ConfigurationProperty(StartupArgsProperty, IsRequired=false)]
		public string StartupArgs
		{
			// MonitorServiceEntry splits this on ';' and MonitorServiceBase.OnStart splits each
			// piece on its first '=', so "a=1;b=2" gives keys a and b; an empty piece from a
			// trailing ';' is skipped.
			get { return (string)this[StartupArgsProperty]; }
			set { this[StartupArgsProperty]=value; }
		}
	}
	#endregion

	#region MonitorSettings
	/// <summary>
	/// 监控服务配置
	/// </summary>
	public class MonitorSettings : SerializableConfigurationSection
	{	
		/// <summary>
		/// 配置数据中,监控数据属性名称
		/// </summary>
		private const string MonitorServicesProperty = "monitorServices";

		/// <summary>
		/// 获取或设置监控服务的配置数据集合
		/// </summary>
		[ConfigurationProperty(MonitorServicesProperty, IsRequired=false)]
		public NamedElementCollection<MonitorServiceData> MonitorServices
		{
			// Elements are keyed by their Name, which MonitorServiceManager uses as the service
			// key.
			get { return (NamedElementCollection<MonitorServiceData>)this[MonitorServicesProperty]; }
			set { this[MonitorServicesProperty] = value; }
		}
	}
	#endregion
}
