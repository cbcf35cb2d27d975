using System.Collections.Specialized;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;

namespace TaskManager
{
	/// <summary>
	/// 监控服务管理器,统一管理所有的监控服务
	/// </summary>
	public sealed class MonitorServiceManager
	{
		/// <summary>
		/// 为线程同步做好准备所需的对象
		/// </summary>
		private static readonly object SyncObject = new object();
				
		/// <summary>
		/// 监控服务本地注册服务集合
		/// </summary>
		private static MonitorServiceEntryCollection _monitorServices;
		
		/// <summary>
		/// 指示是否初始化
		/// </summary>
		private static bool _initialize;
		
		/// <summary>
		/// IMonitorService服务缓存
		/// </summary>
		private static IMonitorService[] _cacheServices;
		
		/// <summary>
		/// 禁止外部创建类的实例
		/// </summary>
		private MonitorServiceManager()
		{
		}
		
		/// <summary>
		/// 初始化监控服务管理器
		/// </summary>
		/// <param name="allServiceDatas">监控服务配置数据集合</param>
		public static void Initialize(NamedElementCollection<MonitorServiceData> allServiceDatas)
		{
			// The check and set are not locked, so two threads calling at the same time could both
			// initialise.
			if(!_initialize)
			{
				_initialize = true;
				
				// 根据监控服务配置数据集,创建并初始化监控服务
				InitializeInternal(Current, allServiceDatas);
			}
		}

		/// <summary>
		/// 重新加载配置数据
		/// </summary>
		/// <param name="allServiceDatas">监控服务配置数据集</param>
		public static void Reload(NamedElementCollection<MonitorServiceData> allServiceDatas)
		{
			// Only interval and start type are updated, and only for names already registered; new
			// or removed config entries are ignored. The running timer period does not change
			// until the next Change call.
			for(int i = 0; i < allServiceDatas.Count; i ++)
			{
				MonitorServiceData item = allServiceDatas.Get(i);
				MonitorServiceEntry entry = Current.Get(item.Name);
				if(entry != null)
				{
					// 根据最新设置监控项
					entry.Service.Interval = item.Interval * 1000;
					entry.Service.StartType = item.StartType; 
				}
			}
		}

		/// <summary>
		/// 根据服务名称获取监控服务
		/// </summary>
		/// <param name="name">服务名称</param>
		/// <returns>返回监控服务,不存在则返回null</returns>
		public static IMonitorService Get(string name)
		{
			MonitorServiceEntry entry = Current.Get(name);
			if(entry != null)
			{
				return entry.Service;
			}
			return null;
		}
	
		/// <summary>
		/// 添加监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		/// <param name="monitorService">监控服务对像</param>
		/// <param name="startupArgs">启动参数</param>
		public static void Add(string name, IMonitorService monitorService, string[] startupArgs)
		{
			// An automatic service is already started inside this constructor, before it is
			// registered.
			MonitorServiceEntry entry = new MonitorServiceEntry(monitorService, startupArgs);
			
			// 初始化服务注册条目
			InitializeEntry(entry);
			
			// 添加服务
			Add(name, entry);
		}

		/// <summary>
		/// 添加监控服务,无启动参数
		/// </summary>
		/// <param name="monitorService">监控服务</param>
		/// <param name="startupArgs">监控服务启动参数</param>
		public static void Add(IMonitorService monitorService, string[] startupArgs)
		{
			if(monitorService != null)
			{
				Add(monitorService.Name, monitorService, startupArgs);	
			}			
		}
		
		/// <summary>
		/// 移除监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public static void Remove(string name)
		{
			// Release happens inside the lock so the timer is disposed before the entry
			// disappears.
			lock(Current.SyncRoot)
			{
				MonitorServiceEntry entry = Current.Get(name);
				if(entry != null)
				{
					// 先释放监控服务相关资源
					entry.Release();
				}
				// 移除监控服务
				Current.Remove(name);
				_cacheServices = null;
			}
		}
		
		/// <summary>
		/// 移除监控服务
		/// </summary>
		/// <param name="monitorService">监控服务</param>
		public static void Remove(IMonitorService monitorService)
		{
			if(monitorService != null)
			{
				Remove(monitorService.Name);	
			}			
		}

		/// <summary>
		/// 判断是否包含监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		/// <returns>包含返回true,否则为false</returns>
		public static bool ContainsKey(string name)
		{
			return Current.Get(name) != null;
		}

		/// <summary>
		/// 启动指定的监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		/// <param name="args">启动参数</param>
		public static void StartService(string name, string[] args)
		{
			MonitorServiceEntry entry = Current.Get(name);
			if(entry != null)
			{
				// 启动监控服务
				entry.StartService(args);
			}
		}
		
		/// <summary>
		/// 启动指定的监控服务
		/// </summary>
		/// <param name="monitorSerivce">监控服务对像</param>
		/// <param name="args">启动参数,为null的话,则使用监控服务自身
		/// 的参数</param>
		public static void StartService(IMonitorService monitorSerivce, string[] args)
		{
			if(monitorSerivce != null)
			{
				StartService(monitorSerivce.Name, args);
			}			
		}

		/// <summary>
		/// 启动指定的监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public static void StartService(string name)
		{
			StartService(name, null);
		}
		
		/// <summary>
		/// 启动指定的监控服务
		/// </summary>
		/// <param name="monitorSerivce">监控服务对像</param>
		public static void StartService(IMonitorService monitorSerivce)
		{
			StartService(monitorSerivce, null);
		}
	
		/// <summary>
		/// 停止指定的监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public static void StopService(string name)
		{
			MonitorServiceEntry entry = Current.Get(name);
			if(entry != null)
			{
				// 停止监控服务
				entry.StopService();
			}
		}
		
		/// <summary>
		/// 停止指定的监控服务
		/// </summary>
		/// <param name="monitorSerivce">监控服务</param>
		public static void StopService(IMonitorService monitorSerivce)
		{
			if(monitorSerivce != null)
			{
				StopService(monitorSerivce.Name);
			}			
		}
       
		/// <summary>
		/// 暂停指定的监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public static void PauseService(string name)
		{
			MonitorServiceEntry entry = Current.Get(name);
			if(entry != null)
			{
				entry.PauseService();
			}			
		}
		
		/// <summary>
		/// 暂停指定的监控服务
		/// </summary>
		/// <param name="monitorSerivce">监控服务对像</param>
		public static void PauseService(IMonitorService monitorSerivce)
		{
			if(monitorSerivce != null)
			{
				PauseService(monitorSerivce.Name);
			}			
		}
		
		/// <summary>
		/// 继续执行指定的监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public static void ContinueService(string name)
		{
			MonitorServiceEntry entry = Current.Get(name);
			if(entry != null)
			{
				entry.ContinueService();
			}			
		}
		
		/// <summary>
		/// 继续执行指定的监控服务
		/// </summary>
		/// <param name="monitorSerivce">监控服务对像</param>
		public static void ContinueService(IMonitorService monitorSerivce)
		{
			if(monitorSerivce != null)
			{
				ContinueService(monitorSerivce.Name);
			}			
		}
		
		/// <summary>
		/// 初始化所有监控服务数据
		/// </summary>
		/// <param name="allServices">监控服务注册条目集合</param>
		/// <param name="allServiceDatas">所有监控服务的配置数据集</param>
		private static void InitializeInternal(
			MonitorServiceEntryCollection allServices,
			NamedElementCollection<MonitorServiceData> allServiceDatas)
		{
			if(allServices != null && allServiceDatas != null && allServiceDatas.Count > 0)
			{
				// 循环每个监控服务数据，根据每个数据创建对应的监控服务实例，并
				// 初始化每个服务，然后将服务做为一个注册条目添加到全局集合中.
				foreach (MonitorServiceData item in allServiceDatas)
				{
					// Entries built from config are initialized like added ones, so renaming
					// them re-keys the collection.
					MonitorServiceEntry entry = new MonitorServiceEntry(item);
					InitializeEntry(entry);
					// 添加服务
					Add(item.Name, entry);
				}	
			}		
		}
		
		/// <summary>
		/// 初始化监控服务条目
		/// </summary>
		/// <param name="entry">注册条目</param>
		private static void InitializeEntry(MonitorServiceEntry entry)
		{
			if(entry != null)
			{
				entry.SettingChanged += new SettingChangedEventHandler(SettingChangedHandler);	
			}
		}
		
		/// <summary>
		/// 添加监控服务
		/// </summary>
		/// <param name="name">监控服务名称</param>
		/// <param name="entry">注册条目</param>
		private static void Add(string name, MonitorServiceEntry entry)
		{
			lock(Current.SyncRoot)
			{				
				// An entry already under this name is released before it is replaced, so its timer stops.
				MonitorServiceEntry replaced = Current.Get(name);
				if(replaced != null && replaced != entry)
				{
					replaced.Release();
				}
				// 添加服务
				Current.Set(name, entry);
				_cacheServices = null;
			}
		}
		
		/// <summary>
		/// 当监控服务配置改变时,处理函数
		/// </summary>
		/// <param name="sender">事件引发对像</param>
		/// <param name="e">配置改变事件参数</param>
		private static void SettingChangedHandler(object sender, SettingChangedEventArgs e)
		{
			string oldName = e.OldName;
			MonitorServiceEntry entry = sender as MonitorServiceEntry;
			// Renaming a service re-keys it: the entry under the old name is removed and the same
			// entry is added under the new one, keeping its timer.
			if(entry != null && entry.Service != null && oldName != entry.Service.Name)
			{
				// 移除
				Current.Remove(oldName);
				// 添加
				Add(entry.Service.Name, entry);
			}	
		}
		
		/// <summary>
		/// 获取当前监控服务管理器所管理的监控服务集合
		/// </summary>
		private static MonitorServiceEntryCollection Current
		{
			get
			{
				// The lock makes lazy creation happen once; the collection is then returned
				// outside the lock.
				lock(SyncObject)
				{
					if(_monitorServices == null)
					{
						_monitorServices = new MonitorServiceEntryCollection();
					}
				}
				
				// 返回监控服务管理器所管理监控服务集合
				return _monitorServices;
			}
		}
		
		/// <summary>
		/// 包含关键字/系统。对象对的元素数在该非排序对象集合 
		/// </summary>
		public static int Count
		{
			get { return Current.Count; }
		}
		
		/// <summary>
		/// 获取包含在 NameObjectCollectionBase 实例中的关键字集合。
		/// </summary>
		public static NameObjectCollectionBase.KeysCollection Keys
		{
			get { return Current.Keys; }
		}

		/// <summary>
		/// 获取包含在 NameObjectCollectionBase 实例中的所有值的IMonitorService数组。
		/// </summary>
		public static IMonitorService[] Values
		{
			get
			{	
				// 一次性获取所有服务
				// 如果为空则从全局集合中获取一次
				if(_cacheServices == null)
				{
					MonitorServiceEntry[] entrys = Current.Values;

					lock(SyncObject)
					{
                        // 赋值
						if(!Utility.IsEmpty(entrys))
						{
							int len = entrys.Length;

							_cacheServices = new IMonitorService[len];

							for(int i = 0; i < len; i ++)
							{
								_cacheServices[i] = entrys[i].Service;
							}
						}
					}					 
				}
				
				// 返回服务缓存
				return _cacheServices;
			}
		}
	}
}
