(function ($) {
    $.fn.checkbox = function (options) {
        var o = $.extend({ tooltip: '' }, options);
        if (o.tooltip) this.attr('title', o.tooltip);
        return this.change(function () {
            $(this).trigger(this.checked ? 'check' : 'uncheck');
        });
    };
})(jQuery);
