/*
 * Provides one shared application component that, when started, checks the supplied configurations
 * for an entry whose control type is NAC. If it finds one, it writes a trace message saying the
 * NAC system is initialized.
 */
using GWSDTAService;
using GDta;
using GDta.GDTAPersist;
using LorvaNor;
using System.Collections.Generic;

namespace GWSDTAServiceNAC
{
    public class ApplicationComponent : GWSDTAService.IApplicationComponent
    {
        /// <summary>
        /// Created when the type is initialized, so GetInstance hands every caller the same object
        /// and the null branch there does not run.
        /// </summary>
        private static ApplicationComponent _instance = new ApplicationComponent();
        private ApplicationComponent() { }

        public static GWSDTAService.IApplicationComponent GetInstance()
        {
            if (_instance == null) _instance = new ApplicationComponent();
            return _instance;
        }

        public void Start(IEnumerable<Config> configs, Database db, ILogger logger)
        {
            bool found_this = false;
            bool other_configs_found_of_this = false;
            foreach (Config config in configs)
            {
                // One NAC entry is enough to set the flag; the loop still visits the remaining
                // configurations without changing the result.
                if (config.ACType == GDeclaration.EControlType.NAC)
                {
                    found_this = true;
                }
            }
            if (found_this && !other_configs_found_of_this)
                logger.Trace(LogLevel.NormalWithProperties, "Application_Start: [NAC] System initialized");
        }
    }
}
