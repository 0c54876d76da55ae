global using DxFeedVendor.SessionsManagers.Models;
global using DxFeedVendor.API;
global using DxFeedVendor.API.Models;
global using DxFeedVendor.API.REST;
