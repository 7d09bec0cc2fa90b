/* The licence pages' result area: AK_AjaxCheckOK, AK_AjaxCheckError and getResponseStatusString. */
(function ($) {
    $.fn.AK_AjaxCheckOK = function (o) {
        return this.html(o.html).addClass(o.addClass).show();
    };
    $.fn.AK_AjaxCheckError = function (o) {
        var html = o.html;
        if (o.enable_xhr) html += ' (' + o.status + ' ' + o.statusText + ')';
        return this.html(html).addClass('span_check_error').show();
    };
})(jQuery);

function getResponseStatusString(status) {
    return 'Unexpected response (' + status + ')';
}
