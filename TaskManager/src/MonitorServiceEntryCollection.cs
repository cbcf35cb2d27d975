using System;
using System.Collections.Specialized;

namespace TaskManager
{	
	/// <summary>
	/// 监控服务本地注册条目集合
	/// </summary>
	internal sealed class MonitorServiceEntryCollection : NameObjectCollectionBase
	{
		/// <summary>
		/// 注册条目集合的值对像缓存
		/// </summary>
		private MonitorServiceEntry[] _cacheValues;
		
		/// <summary>
		/// 清除值对像缓存
		/// </summary>
		private void ClearCache()
		{
			_cacheValues = null;
		}
		
		/// <summary>
		/// 添加注册条目
		/// </summary>
		/// <param name="entry">注册条目实例</param>
		public void Add(MonitorServiceEntry entry)
		{
			 // Adding under an existing service name replaces that entry.
			 Set(entry);
		}

		/// <summary>
		/// 移除监控服务注册条目
		/// </summary>
		/// <param name="name">监控服务名称</param>
		public void Remove(string name)
		{
			// 清除缓存值
			ClearCache();
			
			// 从基类中移除
			BaseRemove(name);
		}

		/// <summary>
		/// 删除监控服务注册条目
		/// </summary>
		/// <param name="entry">监控服务注册条目</param>
		public void Remove(MonitorServiceEntry entry)
		{
			if(entry != null && entry.Service != null)
			{
				Remove(entry.Service.Name);
			}
		}
		
		/// <summary>
		/// 移除监控服务注册条目
		/// </summary>
		/// <param name="index">输入键在集合的数字索引</param>
		public void Remove(int index)
		{
			// 清除缓存值
			ClearCache();
			BaseRemoveAt(index);
		}
		
		/// <summary>
		/// 获取索引处的注册条目实例
		/// </summary>
		/// <param name="index">索引</param>
		/// <returns>注册条目实例</returns>
		public MonitorServiceEntry Get(int index)
		{
			return BaseGet(index) as MonitorServiceEntry;
		}
		
		/// <summary>
		/// 获取指定关键名的值
		/// </summary>
		/// <param name="name">请求的值的关键名</param>
		/// <returns>指定的关键名或如果没有找到值返回 null 的非排序关键字/系统。对象对包含s字符串的集合</returns>
		public MonitorServiceEntry Get(string name)
		{
			return BaseGet(name) as MonitorServiceEntry;
		}
		
		/// <summary>
		/// 设置注册条目实例
		/// </summary>
		/// <param name="index">索引</param>
		/// <param name="entry">注册条目实例</param>
		public void Set(int index, MonitorServiceEntry entry)
		{
			if(entry != null)
			{
				ClearCache();
				BaseSet(index, entry);
			}			
		}

		/// <summary>
		/// 设置注册条目实例
		/// </summary>
		/// <param name="name">监控服务名称</param>
		/// <param name="entry">注册条目实例</param>
		public void Set(string name, MonitorServiceEntry entry)
		{
			// 如果已存则在先移除
			Remove(name);
			if(entry != null)
			{
				// Set by name removes first and then adds, so one name never maps to two entries.
				BaseAdd(name, entry);
			}
		}
		
		/// <summary>
		/// 设置注册条目实例
		/// </summary>
		/// <param name="entry">注册条目实例</param>
		public void Set(MonitorServiceEntry entry)
		{
			if(entry != null && entry.Service != null)
			{
				Set(entry.Service.Name, entry);
			}
		}

		/// <summary>
		/// 索引器
		/// </summary>
		public MonitorServiceEntry this[int index]
		{
			get { return Get(index); }
			set { Set(index, value); }
		}

		public MonitorServiceEntry this[string name]
		{
			get { return Get(name); }
			set { Set(name, value); }
		}
		
		/// <summary>
		/// 取得同步锁对象
		/// </summary>
		public Object SyncRoot
		{
			// The collection itself is the lock object, shared by every caller that locks
			// SyncRoot.
			get { return this; }
		}

		/// <summary>
		/// 获取该实例的值的字符串数组
		/// </summary>
		public MonitorServiceEntry[] Values
		{
			get
			{
				if (_cacheValues == null)
				{	
					// 从集合中获取所有的值
					object[] values = BaseGetAllValues();
				
					// The array is built once and reused until ClearCache; callers share it and
					// must not modify it.
					if(values != null)
					{
						// 初始化监控服务注册条目数组
						_cacheValues = new MonitorServiceEntry[values.Length];

						// 赋值
						values.CopyTo(_cacheValues, 0);
					}					
				}
				// 返回该实例中包含的值的数组
				return _cacheValues;
			}
		}
	}
}
