/*
 * Checks HS2 receive-notification configs at application start and makes sure a serial-number
 * counter exists for each partner of every such company. One shared instance comes from
 * GetInstance, and Start walks the configs once, checking each HS2 entry field by field. Errors
 * are logged, not thrown, and the success message is logged only when every HS2 entry passed.
 */
using System.Collections.Generic;
using GDta.GDTAPersist;
using GWSDTAService;

namespace GWSDTAServiceHS2
{
    public class ApplicationComponent : IApplicationComponent
    {
        #region コンストラクタ
        /// <summary>
        /// The instance is created eagerly when the class initialises, so GetInstance returns it
        /// without building a new one.
        /// </summary>
        private static ApplicationComponent _instance = new ApplicationComponent();

        private ApplicationComponent()
        {
        }

        public static IApplicationComponent GetInstance()
        {
            if (_instance == null)
            {
                _instance = new ApplicationComponent();
            }
            return (_instance);
        }
        #endregion

        // アプリケーション起動時
        public void Start(IEnumerable<Config> configs, Database db, ILogger logger)
        {
            bool hs2App = false;
            // Any invalid field in any HS2 config sets this flag, which only suppresses the final
            // INFO message and stops neither the loop nor the counter setup.
            bool invalidApp = false;

            foreach (Config config in configs)
            {
                if (config.ACType == GDta.GDeclaration.EControlType.GWS_DTA_RECEIVE_NTC_HS2)
                {
                    // HS2アプリケーション
                    hs2App = true;

                    // The cast assumes each config with this control type is a ConfigHS2, and any
                    // other type would throw InvalidCastException.
                    ConfigHS2 cfHS2 = (ConfigHS2)config;

                    // ポート番号
                    if (cfHS2.PortNumber == 0)
                    {
                        // ポート未定義
                        logger.Trace(LogLevel.ERROR, string.Format("Application_Start: [HS2] Invalid PortNumber (CompanyCode={0}, PortNumber={1})", config.CompanyCode, cfHS2.PortNumber));
                        invalidApp = true;
                    }

                    // ホスト名
                    if (string.IsNullOrEmpty(cfHS2.HostName))
                    {
                        // ホスト名未定義
                        logger.Trace(LogLevel.ERROR, "Application_Start: [HS2] Invalid HostName (CompanyCode=" + config.CompanyCode + ", HostName='" + cfHS2.HostName + "')");
                        invalidApp = true;
                    }

                    // SADIDID
                    if (cfHS2.IssuerId == 0)
                    {
                        // ID未定義
                        logger.Trace(LogLevel.ERROR, string.Format("Application_Start: [HS2] Invalid IssuerId (CompanyCode={0}, IssuerId={1})", config.CompanyCode, cfHS2.IssuerId));
                        invalidApp = true;
                    }

                    // RCVIDID
                    if (cfHS2.ReceiverId == 0)
                    {
                        // ID未定義
                        logger.Trace(LogLevel.ERROR, string.Format("Application_Start: [HS2] Invalid ReceiverId (CompanyCode={0}, ReceiverId={1})", config.CompanyCode, cfHS2.ReceiverId));
                        invalidApp = true;
                    }

                    // シリアル番号管理カウンタのキー存在チェック、未定義なら生成する
                    foreach (GDta.GPartner partner in db.RetrievePartners(config.CompanyCode))
                    {
                        // Counters are created even for a config already marked invalid, and a
                        // failed creation is logged as FATAL without setting invalidApp, so
                        // start-up can still report success.
                        if (!Synchronizer.CreateCounter(Synchronizer.GetSerialNumberCounterKey(partner), db))
                        {
                            // カウンタ生成エラー
                            string message = "Counter creation failed (key=" + Synchronizer.GetSerialNumberCounterKey(partner) + ")";
                            logger.Trace(LogLevel.FATAL, "Application_Start: [HS2] " + message);
                        }
                    }
                }
            }

            // 初期化正常終了
            if (hs2App && !invalidApp)
            {
                // With two HS2 configs, one with PortNumber 0, hs2App and invalidApp are both
                // true, so this line is skipped, and with no HS2 configs nothing is logged either.
                logger.Trace(LogLevel.INFO, "Application_Start: [HS2] System initialized");
            }
        }
    }
}
