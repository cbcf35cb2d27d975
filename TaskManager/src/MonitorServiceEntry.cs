using System;
using System.Threading;

namespace TaskManager
{
	/// <summary>
	/// 监控服务本地条目,所有针对监控服务的操作,必须通过此条目
	/// </summary>
	internal sealed class MonitorServiceEntry
	{		
		/// <summary>
		///  配置改动事件
		/// </summary>
		public event SettingChangedEventHandler SettingChanged;
		
		/// <summary>
		/// 监控服务
		/// </summary>
		private IMonitorService _service;
		
		/// <summary>
		/// 监控服务配置数据
		/// </summary>
		private MonitorServiceData _serviceData;
		
		/// <summary>
		/// 构造函数
		/// </summary>
		/// <param name="monitorServiceData">监控服务配置数据</param>
		public MonitorServiceEntry(MonitorServiceData monitorServiceData)
		{
			// 配置数据对像赋值
			_serviceData = monitorServiceData;
			
			// 根据服务配置数据创建监控服务
			_service = CreateIMonitorService(monitorServiceData);
		}
		
		/// <summary>
		/// 释放资源
		/// </summary>
		public void Release()
		{
			// Only the timer is disposed. The service's running state and the SettingChanged
			// subscription are left unchanged.
			if(_service != null && _service.TimerState != null && _service.TimerState.Timer != null)
			{
				// 停止计时器
				_service.TimerState.Timer.Dispose();
			}
		}

		/// <summary>
		/// 构造函数
		/// </summary>
		/// <param name="service">监控服务</param>
		/// <param name="startArgs">启动参数</param>
		public MonitorServiceEntry(IMonitorService service, string[] startArgs)
		{
			// 如果为null则引发ArgumentNullException异常并退出
			if(service == null)Error.NullIMonitorService(); 
            
			// 装载
			_service = service;
			
			// 初始化监控服务
			Initialize(service, startArgs);
		}

		/// <summary>
		/// 启动服务
		/// </summary>
		/// <param name="args">传递服务参数</param>
		public void StartService(string[] args)
		{
			// 判断是否允许启动服务
			if(_service != null && !_service.IsRunning && _service.StartType != StartType.Disabled)
			{
				 // 如果args参数为空,则使用服务数据的启动参数
				 string[] serviceArgs = args;
				 // Only a null args array falls back to configured arguments; an empty array is
				 // passed through as given. Entries created from an IMonitorService have no config
				 // data, so for them null stays null.
				 if(args == null && _serviceData != null)
				 {
					// Throws if StartupArgs is absent from the configuration, because the property
					// is then null.
					serviceArgs = _serviceData.StartupArgs.Split(';');
				 }
				 
				// 引发监控服务的OnStart方法
				_service.OnStart(serviceArgs);
				
				// 开始计时器
				ChangeThreadTimer(_service, true);
			}
		}

		/// <summary>
		/// 停止服务
		/// </summary>
		public void StopService()
		{
			if(_service != null)
			{
				// 判断监控服务是否运行或暂停状态,若是这两种状态时才允许停止服务
				if(_service.IsRunning || _service.IsPaused)
				{
					// 暂停计时器
					ChangeThreadTimer(_service, false);
				
					// 引发监控服务的OnStop方法
					_service.OnStop();
				}
			}
		}

		/// <summary>
		/// 暂停服务
		/// </summary>
		public void PauseService()
		{
			// 当监控服务运行且未暂停时允许暂停服务
			if(_service != null && _service.IsRunning && !_service.IsPaused)
			{
				// 暂停计时器
				ChangeThreadTimer(_service, false);

				// 引发监控服务的OnPause方法
				_service.OnPause();
			}
		}

		/// <summary>
		/// 继续服务
		/// </summary>
		public void ContinueService()
		{
			// 当监控服务暂停状态时,继续服务
			if(_service != null && _service.IsPaused && _service.IsRunning)
			{
				// 继续服务
				_service.OnContiue();

				// 开启计时器
				ChangeThreadTimer(_service, true);
			}
		}

		/// <summary>
		/// 根据配置数据创建监控服务对像
		/// </summary>
		/// <param name="monitorServiceData">监控服务配置数据</param>
		/// <returns>返回创建的监控服务的对像</returns>
		private IMonitorService CreateIMonitorService(MonitorServiceData monitorServiceData)
		{
			IMonitorService service = null;

			if(monitorServiceData != null)
			{				
				// 创建服务对像
				service = Utility.CreateObject(monitorServiceData.Type) as IMonitorService;
				
				if(service != null)
				{					
					// 设置服务名称
					service.Name =monitorServiceData.Name;
					
					// 设置服务触发周期
					service.Interval = monitorServiceData.Interval * 1000;
					
					// 设置服务启动方式
					service.StartType = monitorServiceData.StartType;

					// 解析服务的启动参数
					string[] args = monitorServiceData.StartupArgs.Split(';');
                
					// Automatic services start here, during construction, before the entry is
					// added to any collection.
					Initialize(service, args);					
				}
			}

			return service;
		}
		
		/// <summary>
		/// 初始化监控服务
		/// </summary>
		/// <param name="service">监控服务</param>
		/// <param name="args">启动参数</param>
		private void Initialize(IMonitorService service, string[] args)
		{
            if(service != null)	
            {
				// Subscribed before OnStart so that name changes made during start reach this
				// entry's own SettingChanged.
				service.SettingChanged += new SettingChangedEventHandler(SettingChangedHandler);
				// 当服务启动方式为自动
				if(service.StartType == StartType.Automatic)
				{
					// 自动在后台装载所有配置为自动启动的服务
					service.OnStart(args);

					// 启动计时器
					ChangeThreadTimer(service, true);
				}
			}
			return ;
		}
		
		/// <summary>
		/// 改变线程计时器的状态
		/// </summary>
		/// <param name="service">监控服务</param>
		/// <param name="enabled">可用状态</param>
		private void ChangeThreadTimer(IMonitorService service, bool enabled)
		{
			if(service != null)
			{
				// 获取计时器状态对像
				TimerState timerState = service.TimerState;
				
				// 如果为空则创建一个
				Timer timer;
				// The timer is created lazily on first enable and then reused; the initial due
				// time Infinite keeps it idle until Change below.
				if(timerState == null)
				{
					timerState = new TimerState(service);
					TimerCallback callback = new TimerCallback(HandlerTimerCallback);
					// 创建线程计时器
					timer = new Timer(callback, timerState,
						Timeout.Infinite, service.Interval);
					// 设置计数器的状态
					timerState.Timer = timer;
					// 设置服务的计时对像
					service.TimerState = timerState;
				}
				else
				{
					// 获取线程计时器
					timer = timerState.Timer;
				}
				
				// 根据配置参数设置启动计时器或关闭计时器
				int dueTime = Timeout.Infinite;
				if (enabled) 
					dueTime = 0;

				// 启动或停止计时器
				if(service.Interval > 0)
				{
					timer.Change(dueTime, service.Interval);
				}
			}
		}
		
		/// <summary>
		/// 系统计时器超时时调用的处理函数
		/// </summary>
		/// <param name="state">参数</param>
		private static void HandlerTimerCallback(object state)
		{			
			TimerState timerState = state as TimerState;

			// The timer is halted while OnExecute runs, so ticks do not overlap when a run lasts
			// longer than the interval.
			if(timerState != null && timerState.Timer != null)
			{
				// 停止计时器
				timerState.Timer.Change(Timeout.Infinite, timerState.Service.Interval);
			}

			// A tick that comes after a pause or stop executes nothing and leaves the timer halted.
			if(timerState != null && (!timerState.Service.IsRunning || timerState.Service.IsPaused))
			{
				return;
			}

			if(timerState != null && timerState.Service != null)
			{
				try
				{
					// 执行方法
					timerState.Service.OnExecute();
				}
				catch(Exception)
				{
					// A run that throws is dropped; the timer starts again below for the next run.
				}
			}
			
			// A pause or stop made while OnExecute ran keeps the timer halted.
			if(timerState != null && timerState.Timer != null && timerState.Service.IsRunning && !timerState.Service.IsPaused)
			{
				try
				{
					// 启动计时器
					timerState.Timer.Change(timerState.Service.Interval, 
							timerState.Service.Interval);
				}
				catch(ObjectDisposedException)
				{
					// Release disposed the timer while OnExecute ran; it stays stopped.
				}
			}
		}
        
		/// <summary>
		/// 监控服务配置改变时,处理函数
		/// </summary>
		/// <param name="sender">事件引发对像</param>
		/// <param name="e">配置改变事件参数</param>
		private void SettingChangedHandler(object sender, SettingChangedEventArgs e)
		{
			// 如果指定此服务处理事件,则传播事件
			if(SettingChanged != null)
			{
				SettingChanged(this, e);
			}
		}
		
		/// <summary>
		/// 获取监控服务
		/// </summary>
		public IMonitorService Service
		{
			get { return _service; }
		}
	}    
}
