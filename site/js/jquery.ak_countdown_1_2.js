/* Countdown to a date: days, hours, minutes and seconds left, redrawn every second. */
var _fn_ak_countdown = {
    /* $el receives the countdown; each part is a box of the class cssClass, width px wide. */
    init: function ($el, cssClass, width, tDays, tHours, tMinutes, tSeconds) {
        this.$el = $el; this.cssClass = cssClass; this.width = width;
        this.labels = [tDays, tHours, tMinutes, tSeconds];
    },
    /* The end: month 1 to 12. */
    set_date: function (year, month, day, hour, minute, second) {
        this.end = new Date(year, month - 1, day, hour, minute, second);
    },
    start: function () {
        var self = this;
        this.draw();
        window.setInterval(function () { self.draw(); }, 1000);
    },
    draw: function () {
        var left = Math.max(0, Math.floor((this.end - new Date()) / 1000));
        var parts = [Math.floor(left / 86400), Math.floor(left / 3600) % 24, Math.floor(left / 60) % 60, left % 60];
        var html = '';
        for (var i = 0; i < 4; i++) {
            html += '<div class="' + this.cssClass + '" style="display:inline-block;min-width:' + this.width + 'px">' +
                '<div>' + (parts[i] < 10 ? '0' : '') + parts[i] + '</div><div>' + this.labels[i] + '</div></div>';
        }
        this.$el.html(html);
    }
};
