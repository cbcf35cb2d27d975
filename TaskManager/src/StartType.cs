namespace TaskManager
{
	/// <summary>
	/// 服务启动方式
	/// </summary>
	public enum StartType
	{
		/// <summary>
		/// 自动
		/// </summary>
		Automatic = 0,

		/// <summary>
		/// 手动
		/// </summary>
		Manual = 1,
		
		/// <summary>
		/// 禁用
		/// </summary>
		Disabled = 2		
	}
}
