// The historical symbols screen imports this namespace and uses nothing of it (the core's loggers are Core.Instance.Loggers).
namespace TradingPlatform.BusinessLayer.Loggers { }
