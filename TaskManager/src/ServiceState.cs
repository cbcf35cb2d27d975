namespace TaskManager
{
	/// <summary>
	/// 监控服务状态
	/// </summary>
	public enum ServiceState
	{
		/// <summary>
		/// 初始化
		/// </summary>
		Initialize = 0,

		/// <summary>
		/// 启动
		/// </summary>
		Start = 1,		
		
		/// <summary>
		/// 停止
		/// </summary>
		Stop = 2,

		/// <summary>
		///  执行
		/// </summary>
		Execute = 3,
		
		/// <summary>
		/// 暂停
		/// </summary>
		Pause = 4,
		
		/// <summary>
		/// 继续
		/// </summary>
		Continue = 5,
	}
}
