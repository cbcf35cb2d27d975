namespace TaskManager
{
	/// <summary>
	/// 监控服务
	/// </summary>
	public interface IMonitorService
	{		
		/// <summary>
		/// 监控服务的名称
		/// </summary>
		string Name {get;set;}
		
		/// <summary>
		/// 监控服务启动方式：启动方式
		/// </summary>
		StartType StartType {get;set;}
		
		/// <summary>
		/// 监控服务触发周期，单位为毫秒
		/// </summary>
		int Interval {get;set;}
		
		/// <summary>
		/// 监控服务的计时器状态
		/// </summary>
		TimerState TimerState {get;set;}

		/// <summary>
		/// 监控服务配置改变事件引发事件
		/// </summary>
		event SettingChangedEventHandler SettingChanged;

		/// <summary>
		/// 启动监控服务
		/// </summary>
		void OnStart(string[] args);
		
		/// <summary>
		/// 停止监控服务
		/// </summary>
		void OnStop();
		
		/// <summary>
		/// 监控服务周期执行的方法
		/// </summary>
		void OnExecute();

		/// <summary>
		/// 暂停监控服务
		/// </summary>
		void OnPause();
		
		/// <summary>
		/// 恢复执行监控服务
		/// </summary>
		void OnContiue();

		/// <summary>
		/// 监控服务是否可暂停
		/// </summary>
		bool CanPause{get;}
		
		/// <summary>
		/// 监控服务是否正处于运行状态
		/// </summary>
		bool IsRunning{get;}
		
		/// <summary>
		/// 监控服务是否正处于暂停状态
		/// </summary>
		bool IsPaused{get;}
	}
}
