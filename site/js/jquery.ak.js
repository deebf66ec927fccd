/* Own jQuery helpers of the licence pages: show the answer of a handler call in a check element. */
(function ($) {
    /* Shows o.html in the element with the class o.addClass (and the section around it). */
    $.fn.AK_AjaxCheckOK = function (o) {
        this.html(o.html).addClass(o.addClass).show().closest('.git_check').show();
        return this;
    };

    /* Shows the error text o.html; with o.enable_xhr the HTTP status and its text follow. */
    $.fn.AK_AjaxCheckError = function (o) {
        var text = o.html;
        if (o.enable_xhr) text += ' (' + o.status + ' ' + o.statusText + ')';
        return this.AK_AjaxCheckOK({ html: text, addClass: 'span_check_error' });
    };
})(jQuery);
