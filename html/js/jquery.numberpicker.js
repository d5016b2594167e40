(function ($) {
    $.fn.numberpicker = function (options) {
        var o = $.extend(true, { numbers: { starts: 0, ends: 59 }, numberText: '' }, options);
        return this.each(function () {
            this.type = 'number';
            $(this).attr({ min: o.numbers.starts, max: o.numbers.ends, step: 1, title: o.numberText }).css('width', '3em');
        });
    };
})(jQuery);
