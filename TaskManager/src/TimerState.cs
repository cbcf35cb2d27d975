using System;
using System.Threading;

namespace TaskManager
{
	/// <summary>
	/// 线程计时器状态
	/// </summary>
	public class TimerState
	{
		/// <summary>
		/// 监控服务线程计时器
		/// </summary>
		private Timer _timer;

		/// <summary>
		/// 监控服务对像执行个数
		/// </summary>
		private int _refCount;
		
		/// <summary>
		/// 监控服务对像
		/// </summary>
		private readonly IMonitorService _monitorService;

		/// <summary>
		/// 构造函数
		/// </summary>
		/// <param name="monitorService">监控服务</param>
		public TimerState(IMonitorService monitorService)
		{
			if(monitorService == null)
			{
				// A service is required because the callback reads its Interval and calls
				// OnExecute on it.
				throw new ArgumentNullException("monitorService");
			}

			_monitorService = monitorService;
		}

		/// <summary>
		/// 自增 1 并用结果替换值
		/// </summary>
		/// <returns>递增操作的结果。</returns>
		public virtual int IncrementRefCount()
		{
			// Interlocked keeps the count correct under concurrent timer callbacks; the RefCount
			// setter is not atomic with these calls.
			return Interlocked.Increment(ref _refCount);
		}
		
		/// <summary>
		/// 自减 1 并用结果替换值
		/// </summary>
		/// <returns>递减操作的结果。</returns>
		public virtual int DecrementRefCount()
		{
			return Interlocked.Decrement(ref _refCount);
		}

		/// <summary>
		/// 获取或设置引用计数线程计时器
		/// </summary>
		public Timer Timer
		{
			get { return _timer; }
			set { _timer = value; }
		}

		/// <summary>
		/// 获取或设置引用计数
		/// </summary>
		public int RefCount
		{
			get { return _refCount; }
			set { _refCount = value; }
		}
		
		/// <summary>
		/// 获取监控服务
		/// </summary>
		public IMonitorService Service
		{
			get {return _monitorService; }
		}
	}
}
