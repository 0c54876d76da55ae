/*
 * Loads exporter plugins by reflection from the exporters folder, creates one instance of each
 * type found and keys it by its Name, so callers can list all exporters or run one by name.
 * Inintialize must run first: until then the dictionary stays empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Exporting;

public class ExporterManager
{
    #region Private fields

    private Dictionary<string, IExporter> exporters;

    #endregion Private fields

    #region Constructors

    public ExporterManager()
    {
        this.exporters = new Dictionary<string, IExporter>();
    }

    #endregion Constructors

    #region Private methods

    private void LoadExporters()
    {
        var types = AssemblyLoader.LoadTypes(FilesHelper.PathToExporters, typeof(IExporter), null, SearchOption.AllDirectories, false, false);

        // A null result from the loader leaves the manager with no exporters.
        if (types == null)
            return;

        foreach (var type in types)
        {
            try
            {
                // A type that cannot be created, such as one without a public parameterless
                // constructor, throws here and is logged and skipped.
                var exporter = (IExporter)Activator.CreateInstance((Type)type)!;
                // Add throws on a duplicate Name, so the first exporter loaded under a name is
                // kept and later ones are logged and dropped.
                exporters.Add(exporter.Name, exporter);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }

    #endregion Private methods

    #region Public methods

    public void Inintialize()
    {
        LoadExporters();
    }

    public List<IExporter> GetAllExporters()
    {
        return this.exporters.Values.ToList();
    }

    public void Export(string exporterName, ExporterParams exporterParams, out string error)
    {
        // An unknown name throws KeyNotFoundException; error is filled only by the chosen
        // exporter.
        this.exporters[exporterName].Export(exporterParams, out error);
    }

    #endregion Public methods
}
