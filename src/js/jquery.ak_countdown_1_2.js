/* The trial countdown: init(element, class, font size, labels), set_date(end, month 1-12), start(). */
var _fn_ak_countdown = {
    init: function ($el, cssClass, fontSize, days, hours, minutes, seconds) {
        this.$el = $el.addClass(cssClass).css('font-size', fontSize + 'px');
        this.labels = [days, hours, minutes, seconds];
    },
    set_date: function (y, month, d, h, m, s) {
        this.end = new Date(y, month - 1, d, h, m, s);
    },
    start: function () {
        var self = this;
        var tick = function () {
            var left = Math.max(0, Math.floor((self.end - new Date()) / 1000));
            var parts = [Math.floor(left / 86400), Math.floor(left / 3600) % 24, Math.floor(left / 60) % 60, left % 60];
            self.$el.html($.map(parts, function (n, i) { return '<span>' + n + ' ' + self.labels[i] + '</span>'; }).join(' '));
            if (left === 0) clearInterval(self.timer);
        };
        this.timer = setInterval(tick, 1000);
        tick();
    }
};
