/* Calls of the pages to the Qt softphone that embeds them: each forwards to the same-named method of
   window.qtChannel (set by the page once the host's web channel is up) and does nothing without it. */
function ak__qtChannel__call(name, args) {
    var channel = window.qtChannel;
    if (channel && typeof channel[name] === 'function') channel[name].apply(channel, args);
}
function ak__qtChannel__jsSetFixedSize(width, height) { ak__qtChannel__call('jsSetFixedSize', [width, height]); }
function ak__qtChannel__jsCloseInternalBrowser() { ak__qtChannel__call('jsCloseInternalBrowser', []); }
function ak__qtChannel__jsOpenInInternalBrowser(url) { ak__qtChannel__call('jsOpenInInternalBrowser', [url]); }
function ak__qtChannel__jsOpenExternalBrowser(url) { ak__qtChannel__call('jsOpenExternalBrowser', [url]); }
function ak__qtChannel__jsTerminatePhone() { ak__qtChannel__call('jsTerminatePhone', []); }
function ak__qtChannel__jsSetLicInfo(licenseKey) { ak__qtChannel__call('jsSetLicInfo', [licenseKey]); }
function ak__qtChannel__jsRestartApplication() { ak__qtChannel__call('jsRestartApplication', []); }
