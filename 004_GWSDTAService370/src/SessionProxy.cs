/*
 * Finds the web cash desk configured for a company and matches it by company code, by company and
 * ticket seller, or by company, contractor and desk number. Each public overload builds a match
 * predicate and passes it to the private lookup, which reads the company's configuration from the
 * application proxy. The outcome, including the client id on a hit, is logged at debug level
 * before a miss is turned into an exception, so public callers never receive null.
 */
using System;
using System.Linq;
using GDta.GDeclaration;
using GDta.GDTAPersist;
using GWSDTAService;

namespace GWSDTAService370
{
  internal class SessionProxy : AbstractSessionProxy
  {
    public SessionProxy(Session session, IApplicationProxy appProxy)
      : base(session, appProxy)
    {
    }

    public WebCashDesk370 GetWebCashDesk(string companyCode, int domain, int cashDeskNumber)
    {
      var messageBuilder = new MessageBuilder(
        $"Proxy: Search webCashDesk with contractorId='{domain}' and ticketSellerId='{cashDeskNumber:00}'");

      // Only this overload trims the company code, and only on the argument side. The desk number
      // is padded to two digits, so 7 becomes "07", while 123 stays "123".
      Func<WebCashDesk370, bool> searchPredicate = w =>
        w.CompanyCode.OrEmptyIfNull() == companyCode.OrEmptyIfNull().Trim() &&
        w.ContractorId == domain &&
        w.TicketSellerId.OrEmptyIfNull() == cashDeskNumber.ToString("00").OrEmptyIfNull();

      var result = GetWebCashDesk(companyCode, searchPredicate);

      messageBuilder.AppendSearchResult(result);

      if (result != null)
      {
        messageBuilder.Append($"clientId='{result.ClientID}'");
      }

      // Tracing comes before the throw so that failed searches are also logged.
      _session.Logger.Trace(LogLevel.Debug, messageBuilder);

      if (result == null)
      {
        throw new Exception(
          new MessageBuilder(
              "WebCashDesk not found",
              $"{companyCode}-{domain}-{cashDeskNumber:00}")
            .ToString());
      }

      return result;
    }

    /// <summary>
    /// With no further criteria, the first desk of the company in configuration order wins.
    /// </summary>
    public WebCashDesk370 GetWebCashDesk(string companyCode)
    {
      var messageBuilder = new MessageBuilder(
        $"Proxy: Search webCashDesk for company='{companyCode}'");

      Func<WebCashDesk370, bool> searchPredicate = w =>
        w.CompanyCode.OrEmptyIfNull() == companyCode.OrEmptyIfNull();

      var result = GetWebCashDesk(companyCode, searchPredicate);

      messageBuilder.AppendSearchResult(result);

      if (result != null)
      {
        messageBuilder.Append($"clientId='{result.ClientID}'");
      }

      _session.Logger.Trace(LogLevel.Debug, messageBuilder);

      if (result == null)
      {
        throw new Exception(
          new MessageBuilder(
              "WebCashDesk not found",
              companyCode)
            .ToString());
      }

      return result;
    }

    public WebCashDesk370 GetWebCashDesk(string companyCode, string ticketSellerId)
    {
      var messageBuilder = new MessageBuilder(
        $"Proxy: Search webCashDesk for company='{companyCode}' and ticketSellerId='{ticketSellerId}'");

      Func<WebCashDesk370, bool> searchPredicate = w =>
        w.CompanyCode.OrEmptyIfNull() == companyCode.OrEmptyIfNull() &&
        w.TicketSellerId.OrEmptyIfNull() == ticketSellerId.OrEmptyIfNull();

      var result = GetWebCashDesk(companyCode, searchPredicate);

      messageBuilder.AppendSearchResult(result);

      if (result != null)
      {
        messageBuilder.Append($"clientId='{result.ClientID}'");
      }

      _session.Logger.Trace(LogLevel.Debug, messageBuilder);

      if (result == null)
      {
        throw new Exception(
          new MessageBuilder(
              "WebCashDesk not found",
              $"{companyCode}-{ticketSellerId}")
            .ToString());
      }

      return result;
    }

    private WebCashDesk370 GetWebCashDesk(string companyCode, Func<WebCashDesk370, bool> predicate)
    {
      var config = _appProxy.GetConfig(companyCode);
      // The check uses the exact runtime type, so a subclass of Config370 counts as a miss, just
      // like a missing or non-AC_GWS30 configuration.
      if (config == null || config.ACType != EControlType.AC_GWS30 || config.GetType() != typeof(Config370))
      {
        return null;
      }

      // OfType skips entries that are not WebCashDesk370, and FirstOrDefault returns the first
      // match or null.
      return
        ((Config370) config).WebCashDesks.OfType<WebCashDesk370>().FirstOrDefault(predicate);
    }
  }

  internal static class StringExtensions
  {
    /// <summary>
    /// Mapping null to an empty string makes a null field and an empty argument compare as equal.
    /// </summary>
    public static string OrEmptyIfNull(this string value)
    {
      return value ?? string.Empty;
    }
  }
}
