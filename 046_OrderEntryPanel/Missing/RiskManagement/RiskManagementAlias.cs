// the plan settings screen names the core's risk namespace by its last part (RiskManagement.RiskRulesPlan), as a
// file of the core's own namespace would; this alias resolves it.
global using RiskManagement = TradingPlatform.BusinessLayer.RiskManagement;
