Imports System.Web
Imports System.Web.UI
Imports System.Text

''' <summary>
''' Holds the server-side helpers that put client-side overlays on the current Web Forms page. Each
''' box has two steps: an Init method registers its CSS and JavaScript function, and a Show method
''' registers a startup script that calls that function. The Init step for a box must be on the page
''' before its Show script runs in the browser.
''' </summary>
Public Class Notification

    ''' <summary>
    ''' Prepares text for use inside a single-quoted JavaScript literal that is later passed to
    ''' jQuery's html(). ByRef only rewrites the caller's variable, and both callers pass their own
    ''' ByVal parameter, so the change stays inside the Show method.
    ''' </summary>
    Private Shared Sub ReplaceMessageChars(ByRef message As String)

        ' Nothing and empty are left unchanged. String.Format then writes Nothing as an empty
        ' string, so the script receives ''.
        If message Is Nothing OrElse message.Length = 0 Then Exit Sub

        ' HTML-encoding has to run before the <br> replacements. Otherwise the inserted tags would
        ' be encoded and appear as literal text.
        message = HttpUtility.HtmlEncode(message)
        ' A single quote here would end the '{0}' literal in the generated script. As an entity,
        ' html() still shows it as an apostrophe.
        message = Replace(message, "'", "&#39;")
        ' A backslash would start a JavaScript escape sequence inside the quoted literal, so it
        ' becomes an HTML entity that html() shows as a backslash.
        message = Replace(message, "\", "&#92;")
        ' CR LF pairs are replaced first, so each pair becomes one <br>. For example, "a" & vbCrLf
        ' & "b" gives "a<br>b", not "a<br><br>b". Any remaining lone CR or LF is then handled by
        ' the next two lines.
        message = Replace(message, vbCrLf, "<br>")
        message = Replace(message, Chr(13), "<br>")
        message = Replace(message, Chr(10), "<br>")
        ' Trimming runs last, so it only removes outer spaces or tabs. Line breaks have already
        ' become <br> and are not trimmed.
        message = message.Trim

    End Sub

    ''' <summary>
    ''' Shows a centred message box over a dimmed page, styled as either information or error.
    ''' Clicking anywhere on it, or waiting for an optional timeout, closes it.
    ''' </summary>
    Public Class DialogBox

        ''' <summary>
        ''' Builds the stylesheet and the akDialogShow function, minifies both and registers them
        ''' under fixed keys. It must be called for a page before ShowDialogBox, whose startup
        ''' script calls akDialogShow.
        ''' </summary>
        Public Shared Sub InitDialogBox()

            ' Every fragment starts with a newline, so the generated CSS and script keep one rule
            ' or statement per line.
            Dim crlf As String = Environment.NewLine

            Dim css As New StringBuilder
            ' The overlay and the dialog layer both span the full page, so clicks anywhere reach
            ' one of their handlers.
            css.Append(crlf & ".akoverlay, .akdialog  { top:0; left:0; height:100%; width:100%; }")
            ' The overlay is fixed to the viewport at z-index 2000. The dialog layer sits one
            ' level above it at 2001.
            css.Append(crlf & ".akoverlay             { position:fixed; background:dimgray; opacity:0.8; filter:alpha(opacity=80); z-index:2000; }")
            css.Append(crlf & ".akdialog              { position:absolute; z-index:2001; font-size:80%; }")
            ' The table/table-cell pair centres the box both vertically (vertical-align:middle)
            ' and horizontally (text-align:center).
            css.Append(crlf & ".akdialog .dialog_wrapper  { display:table; width:100%; height:100%; font-family:tahoma; font-size:12px; line-height:150%; }")
            ' white-space:nowrap stops automatic wrapping, so the message breaks only at the <br>
            ' tags made by ReplaceMessageChars.
            css.Append(crlf & ".akdialog .dialog_container{ display:table-cell; text-align:center; vertical-align:middle; background:white; padding:40px; white-space:nowrap; background:transparent; }")
            ' The 65px left padding leaves room for the state icon, which is drawn without
            ' repeating at 10px 10px.
            css.Append(crlf & ".akdialog .dialog_box      { display:inline-block; text-align:left; background:#e5e5e5 none no-repeat 10px 10px; padding:25px 25px 25px 65px; border-radius:5px; border:solid 1px transparent; }")
            ' The information style sets its own colours and inline image. The script picks it
            ' when true_false is truthy.
            css.Append(crlf & ".akdialog .dialog_info     { background-color:azure; border-color:dodgerblue; background-image:url(data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAADAAAAAwCAYAAABXAvmHAAAABHNCSVQICAgIfAhkiAAAAAlwSFlzAAALEwAACxMBAJqcGAAAB2ZJREFUaIHtmW1wVNUZx//Pc3c3CQm0ktTUGaulCkM22S0UqoG8bMHJDCjmRYykVQRKK02AzhSBGSodS9XOtFU7dAhRHBSEFkpo86LMUKDY3byAlYxtEkJppYq2lFZAMGlIsnufpx9gbUju7t7dAF/k/+3ec59zfr/cm3vungPcyI18ukNXs6+c/Ps9IIdHIeMBGqvQVIKGQHSOlE6qckePMbrtpH9r31UbdKT1Hl/xPSr8KFTuBXM6AIiIyYwLAP8XEAeAdIBdAADRPiV9A0w7evDZ2pHKJCpAnsKSryvoCQBuAT4ioAGkBwnGW0k9GSfa2jYFBxd4fGW3iqmTQDpDicoYGAfBGRCeT+oNrW9re733ughk5d2fbRjGJgDTBWg3oD+5OKr/N+/s3dsfTz/ZvpKvQXQ1Ec8G8AGUKjub6vbEyxOXQE5h6TcFsgFAD5RXdTXVvwpA4x10cDwFxYVKXAPALaq/+Byff9zv94fs1tsWyC4s+TGB1gCyj4PG/PZDdf9JiNgid86alZTUm/QsgZaJ6H4Yrge6/LU9dmptCeQUlvwUoFUCfaErMGkpsE5GhhxhnIKSJSDdqODm0QOOWYcP774YqyamQE5h2XcBXa/QDUcDDcuvDmrkZBcWP0rgLaq6+2hTw0MAMK26fREzzQXUJMErzUu99eHrowp4fGW5ppoBFnqts7nhQYzwebeb7ILStaryQ1JjymceWbeQgF5H8uinLn4cdDld/dVQOtBSlbM1qoDbXe6ijP4OBTtTXM7JbQdqL1wP+MshT0FxwehvPF1GSmdbqjxPhxt8r7ybHOr7ONBS+eW7AIAj9cDpwRUEnsCgJdcZHgDUCh4A/IvGXTHxWQp4i4pSobISitc6A3X7ryWpVabXtP/cCh4A8ms68gB6P3zssOpA+lIXgZFuijxzLUGtEg1++gvtU9XU5x3KJeFzlndACAshePtYc+Ob1xJ2aC7B41wkeDJRreIs8y/LOR0+P+wOZBeUfIGAKWBdaTmKKuXXdHxFGK5+GjjStmRq0PK6hOG9T0WDb12edWpw27A7oKCZAEDAvqFt0zb+6ea8ms4/KGExCcqTQ0mt+TWd7usBL+c+fGgovKUAAVMAdHcEGjqHtRE9K4o1LZXeqpYq7wpymg8rZPtIJOzA9x1ueLx7//oNVvXDBQgTRHEclpMW33Joqac1fNT82KS/GjDmieq2u6s7shKBB/BRrMem/2RbiQD32BKAIpNI/xlp0NznWlMGHwcqs/8mQvOYEZdEGL610vujaPCty7NOKfAPBqd48u+7yY5AGgDLL0GCbjRGpb1cvmuXMfj84WU576hJFQ7gVTsS8cBfGhfdACDkSIspIAyTAGPoeQBoqfTWKfjgqbMTt1tKGKhwsGyNJhEvPAAoIQkAyCkDMQWg6FahMZEAWitzXgpL+J5844rXcOt3PCdIKaJEIvAAQKpjACDpgnbHFgA+IMYXIwkMlghljh0m0Vzl/TspVTigW6a92D7xCnjF+XjhAUBB4yBy1up3s8VbSI8DcqfbXe6KKUHG7yNJsFMqYGLL3dUdWZ/AV3nXxQsPABC4wXzcqsliItNDALuM9P7caAKDJQZuzvjlUImmxya9K2RWOIDfjgT+dt+CZALuAtBq1T5MIMWV5BdBSMD3xhIISxDTgeDnM341VOLNysnvOQZC0xL+ywMYredngpGkqgdsCbQdqL3ALHtV5WHgyYi/F4ZKALTfSsL/vcnnE4W/nPkC+TC5N/OgLYHLeZmZb/X42ufaEQD+LxHKTN8xVCJReHfenNsEOpfB24culEUV6AxMboDIMdPUH5SXl1vOCZEklHhfKDN9x5QXjzhHAg8AxPwEC4vhCD4X6ZoId2CdKPNaZniO/Tu01K7AYIlkcV0hES98jq94KhG+paTVfz64J+KnTdRViez80j0K+Ijx1aOB+mPxiOTVdCwWwTwm2QKi2wGarSFHhR14b1FRqlxMeUuIx5imZB1vbRw2gYUT9Z9UDediAD0E7Lb6kIqWlkrPZih/W5WYiN92nD4z0w48AJL+1M0CTCDWR6LBAzYWtjwFxYWqvA+sR4IhnR2rwxGGsgtK1xNhOaArOwMNEZ/9Twrs9JpTWFwmwK8Bbgc553T5a0/Hroovbne5izMGNgG0ANCfdQYaVtups7246/aVzYKpuxnaTYbO7/A3Wk4siSR7RukdGsJOJkxVYO3RQL3t1ZC4ltcv7w3sAuCGYpvhDK6J9oaIFW9RUar0jVohpGsA7gNkYVegsTGePuLe4MjNfTClxxX8PoRWgYUA3gZgc2eg/pDdPjz5D3xJyFxAqksvbUvpzpDyir801f0rXp6E98jceXNuY8NYLaBFDIwC8L4CB1XpiMHmcRN0hpi6DaEUVblJQeMh6hWmGQx4AREIvy6EZ7qa6v+YKMeIdyndvvI0SHAuQe8jpRlgZES6VoBeiLYw43eGI7RzJI9fOFdzmxUAMLGg7BYnzPGqNBagNIH0MRsXSOhER7PnvWu1OXIjN/Jpzf8A96PLMoqtNuEAAAAASUVORK5CYII=); }")
            ' The error style is used when true_false is falsy.
            css.Append(crlf & ".akdialog .dialog_error    { background-color:papayawhip; border-color:crimson; background-image:url(data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAADAAAAAwCAYAAABXAvmHAAAABHNCSVQICAgIfAhkiAAAAAlwSFlzAAALEwAACxMBAJqcGAAACGZJREFUaIHtWXtw1NUZPd+3m1cFUoQBLAydUgqS7CZRRoTdJFsER4SaBKZBawFlBEwCBTrWPrUxxRadopWW7gZoDCAOKhYSS5VWoWxehDebTTYFx4q0VF4poLSEZH/f1z9CZvLY3z4g9jHD+Wtn77nnO2fv3d/d/S5wEzdxE//XoL4SmrimcbTFIlMUNAEiY5X5NgD9rw1/CtW/A3rMAtovTLvqCuwf9EXdGwrgWtPYL2jRx0RkPjOnX3v7rALNgJwk0GUAUGg/gEcSMA7AkA6aHBWl8n79pOzdeRn//I8GGL/2YFyCJHybRL4H5lshul8t2GxVy86qwtT3w83NXHd0jAjfR6pzAb4LkBYorbSeaVntLZkc/MwDZJX67hTFZoDHKWSHwLKivtC2P1YdAMgsbbpbVZ4GMEOgTWTwnLoltqOxaMQUwOH2L1CSNQDOsuLx2qL0d2KZb6rraZhOSmtFZTBARXsXp5VHO5ejJTrd/qeIsB7g3Wq1ZPSVeQCoK0x7u82wZBDRHmZ62eH2/zDauVEFcHr83wFhhUA3jhjU/ED9Qts/rt9uaBz4VkpL3JmWBwS6kQg/dbr9y6OZF3ELOTy+XBJsB9PrtQX2h0GkN243DIqVJw1p3MKQfCLOqSmy7whHD7sCzrWNIxVcDsbBC4P4kc/cPACUkCQHE+YJ82FV2TjRc2R4OHr4LWToL6GIZ4s+GJhta+tTo2Gwc9mYq0R4EOBEi1peCsc13UKZpb4pqvyeKr5bV2T/uRkvxTVzGqvco0rn2jlYfty743y4gi6Xy3peB+ZAdaSC6gLVFaaPYKe74fsgWkmiX61ZnOYNxTFdAcPAU1D87eJgWm3GsWXlPkui00n5NVX50GrwWzbXrNvN+OOn5iefMz7/NinGkuIEkxalZuWWmPH7tyf+QkQ+FqKnzTgh4VzTlOr0+NXpbnjCjJPiyh9my8rt9ihNcX5tpC07rzZUiPFT85NTs/PeS3HlZXZ935ad92bq5Lwvm9VxuP1POj1+nbS2IeQHE3IF1CJzIWin9uAmM2GStlFK6HZqBmp3nBQj+A2olHUNMX5qfnJrW/tvlfBMwFtR011IvWRImlkdI043CRBkwdyoA5BiujK8NcvuPGcmbGUEAHIAxd00eoboNM/Qkl7mAUDhAFmbzersW5h2hqFVgE6PKsBdvwoMgoqNoLvNRAHA5628yMCrtixfebgQV9quVjK0xF9VWd1TIzUrdzmAlkbvtj+Hq6Wg3RCkZ7obBkYMYI1rTwUzqdChcKIA4K+qWAfggC3Lt8EsBIn1R2bmFbA3VmUsjVSHVA6DmUCUEjEAC40GAIODxyMJA0BjdcUaAe1LyT6yMT8/39IzRFPNttpe5rPzlilgD1RnLARKJFINZT4OAAL5SsQAAAYCgCUusSWaAAAQqN7+awLtDXzcvqlniJ6wZc9cqqpp0ZoHgKt09drZYom8hQBKAoDhA/z/ika8E01VlW6QHgmcbl9vxrFn5T4qYjhjMQ8Aowb+5TIAkOotPcd6ByC0AsDF1jGJ0RYAgNETpg0g0Awi2mLGMcTYzUzD0zJ9o2PRPvWJ/XMdr/RKz7FeARR0CQAutVKv5TLDWEdO/8T4xAoQ/ayxavu7ZryOL7bxsJCUjcue1Ws/m0Fb5VYAANHFnmO9Ayg+AABrO0dVYKwjp3+clSrAtDKc+U4EanecFJFvskhZuBO4KyxsdHrp1cnoFSBeEOgYoYxIwimu/H5WK28H+LlQ5m1ZeUts2bkbQj1iVYNz1JAye+asUZHqKHV4ETUCEQN4l9hOq+j7gHFPBF0io/11Aj0fynxqdm4RIA4AzWaHHQyZZ3Dw5bR77+315ewGwWRAmvcWZZyNGAAAiOkdAk+ZsPr4ADPNFFeekxjHQpp35RVCyDluWMLcxqrK5xXqNwvBSlvkyi0zzeqMX3swWSD3QGlnqPGQAQzQqwCS4uNaHzIThiHDoOh12Nmy8gqg6ky5LW7e1q1bDQBoqq5cZRZClS8JUbJZmUSJf4iZE5l1c9QB6gtt+wU4ZICeQLGG5MTFG3tBMrPrwWXPzlskJM6UofGPdJrvRNcQnXNGT5uWQCwLwcE/hKqR/8YbFog+CciB6oL0w6E4pv/InJ6GmQBtA7CgttBeFoqTmp0zD+DHCNgFIEWgF1KHxi/pab7bHFdeIVQXAGhW0O0ktKqpZvtrJh4eB6gUhJzaAvvvYgoAAA6Pfw9BbNRmjDP7aW3PnDFQLNZ0K3DC5608EU6vExMnfj3pUryMoPOWjwKBrSH/a9+9vmGotU0DSnykrsg+1UzLGq6QISi0Mh/SeHoFqveH6kr4a35/AcCeaIx3or7+zSsAzHuoxcqWYONmgBLZahSF0wrbldi32N6siqUA3ef0NK6KxeSNwDHU/yIBU5Vlcc2ijKh+FYeF093wotPjV4enYUUf+ItU61mnx68Ot8+0E9IV0TV3VclR2lhKwCJRKYtPGrDEO/9LrTfktAdc5R8mBlsvuwHMh6K0ttBWFE0jLabutNPjfwYiPwbDp4ZlfqytcDNMcjfdQSQbSMQOouLaorSoVzrm+wGn23c/lMsFGMys61hoZfVi+19j1QE6Wpcw9AeiWAjIWQI/WrfY/sdYNK73hiY5URJ+ApECgAmsbyn0lTjDssu7xHY53FzHb5r789X2KcqYA6EcYRECeYJticX7l435JFYvN3RHNmGdb4TV4OUkmAPGUAGCAHwMNEP1I6h+2lGF+oPoi9JxR5bOgFUhp6HYLCQv1Rfecep6PfTJLaWr+E/W9iGDs4h0iihNAGQswMOZYQEAERiAnAL4GLHuI9CuLwxqrt46e7bpif0/gYkv1CVNfKEu6b/t4yZuIgz+DQTuuyzfT9FbAAAAAElFTkSuQmCC); }")

            Dim js As New StringBuilder
            ' Arguments: message is inserted as HTML, true_false picks the style,
            ' hide_after_seconds is optional, and on_click_function optionally replaces the
            ' default close handler.
            js.Append(crlf & "function akDialogShow(message, true_false, hide_after_seconds, on_click_function) {")
            ' akDialogHide can be the default even though it is declared further down, because
            ' function declarations are hoisted within akDialogShow. The function also closes over
            ' $overlay and $dialog.
            js.Append(crlf & "    if (!on_click_function) on_click_function = akDialogHide;")
            js.Append(crlf & "    var $overlay=$('<div/>').appendTo($('body')).addClass('akoverlay').click(function(){ on_click_function() });")
            ' There is no semicolon here, so the chained .append on the next line continues this
            ' same expression.
            js.Append(crlf & "    var $dialog=$('<div/>').appendTo($('body')).addClass('akdialog').click(function(){ on_click_function() })")
            js.Append(crlf & "                           .append($('<div class=""dialog_wrapper""><div class=""dialog_container""><div class=""dialog_box"" /></div></div>'));")
            ' The lookup is scoped with find, so only this dialog's box gets the message, even if
            ' other dialogs are still open.
            js.Append(crlf & "    $dialog.find('.dialog_box').html(message).addClass( true_false ? 'dialog_info' : 'dialog_error' );")
            ' parseInt filters the delay. For example, 3 starts a 3000 ms timer. 0, a negative
            ' number, or undefined (parseInt gives NaN, and NaN>0 is false) starts no timer.
            js.Append(crlf & "    if (parseInt(hide_after_seconds)>0) window.setTimeout( function(){ on_click_function() }, hide_after_seconds * 1000);")
            js.Append(crlf & "    function akDialogHide() { $overlay.remove(); $dialog.remove(); }")
            ' When this document is taller than the top-level window, as inside a frame, the
            ' wrapper is capped at the top window's height. This keeps the box centred within that
            ' height.
            js.Append(crlf & "    if (window.innerHeight>top.window.innerHeight) $('.dialog_wrapper').height(top.window.innerHeight);")
            js.Append(crlf & "}")

            ' Minified copies of both blocks are what get registered.
            Dim cssMin As String = CodeMinifier.MinifyStyleSheet(css.ToString)
            Dim jsMin As String = CodeMinifier.MinifyJavaScript(js.ToString)

            ' The CSS and the script use separate fixed keys. The .akoverlay rules are the same as
            ' the ones LoadingBox registers, so having both on a page makes no visual difference.
            Styles.RegisterStyleBlock(cssMin, "key_css_dialog_box_2016")
            Scripts. _
                RegisterBlockHeader(jsMin, "key_js_dialog_box_2016")

        End Sub

        ''' <summary>
        ''' Queues a call to akDialogShow for when the page loads in the browser. TrueFalse picks
        ''' information or error styling, and timeout is in seconds, where 0 means the box stays
        ''' until clicked.
        ''' </summary>
        Public Shared Sub ShowDialogBox(message As String, TrueFalse As Boolean, Optional timeout As Integer = 0)

            ReplaceMessageChars(message)

            ' Doubled braces produce literal braces in the output. Lowercasing gives the
            ' JavaScript literals true and false. For example, ("Saved", True, 5) produces
            ' $(function(){ akDialogShow('Saved', true, 5); }); and jQuery's ready wrapper delays
            ' the call until the DOM exists.
            Dim str As String = String.Format("$(function(){{ akDialogShow('{0}', {1}, {2}); }});",
                                               message, TrueFalse.ToString.ToLower, timeout)

            ' This needs a current request whose handler is a Page. Otherwise DirectCast throws
            ' InvalidCastException, or HttpContext.Current is Nothing and the access throws.
            Dim currentPage As Page = DirectCast(HttpContext.Current.Handler, Page)
            ' ScriptManager ignores a second startup script with the same type and key. The key
            ' from Common.NewGUID(12) is what keeps separate calls in one request from being
            ' merged. True makes ScriptManager add the script tags.
            ScriptManager.RegisterStartupScript(currentPage, currentPage.GetType(), Common.NewGUID(12), str, True)

        End Sub

    End Class

    ''' <summary>
    ''' Shows a message over a dimmed page together with an inline background image. Unlike the
    ''' dialog, clicking does not close it, so it ends only through akLoadingHide or a timeout.
    ''' </summary>
    Public Class LoadingBox

        ''' <summary>
        ''' Registers the loading box's CSS and akLoadingShow function under their own keys. It must
        ''' be called before ShowLoadingBox.
        ''' </summary>
        Public Shared Sub InitLoadingBox()

            Dim crlf As String = Environment.NewLine

            Dim css As New StringBuilder
            css.Append(crlf & ".akoverlay, .akloading     { top:0; left:0; height:100%; width:100%; }")
            ' These overlay rules are the same as the dialog's, so either Init method provides
            ' them.
            css.Append(crlf & ".akoverlay                 { position:fixed; background:dimgray; opacity:0.8; filter:alpha(opacity=80); z-index:2000; }")
            css.Append(crlf & ".akloading                 { position:absolute; z-index:2001; font-size:80%; }")
            css.Append(crlf & ".akloading .loading_wrapper    { display:table; width:100%; height:100%; font-family:tahoma; font-size:12px; line-height:150%; }")
            css.Append(crlf & ".akloading .loading_container  { display:table-cell; text-align:center; vertical-align:middle; background:white; padding:40px; white-space:nowrap; background:transparent; }")
            ' min-width gives the box a floor of 300px. The image is positioned at 50% 90%, which
            ' places it centred near the bottom of the box.
            css.Append(crlf & ".akloading .loading_box        { display:inline-block; min-width:300px; background:#e5e5e5 none no-repeat 50% 90%; padding:25px 25px 25px 25px; border-radius:5px; border:solid 1px transparent; }")
            css.Append(crlf & ".akloading .loading_bg         { background-color:azure; border-color:dodgerblue; background-image:url(data:image/gif;base64,R0lGODlhIAEEAIABAB6Q/////yH/C05FVFNDQVBFMi4wAwEAAAAh+QQJAAABACwAAAAAIAEEAAACLYyPoIrtD89isdqLs968+w+GYjKN0QSY6sq27gtzaDzH9o3n+lvz5Q4MCoetAgAh+QQJAAABACwAAAAAIAEEAAACKYyPqct9AKGbtNqLs968+w+GTwSI5omm6sq2FVm68kzX9o3B+M73/lUAACH5BAkAAAEALAAAAAAgAQQAAAIojI+py+0PgZSw2ouz3rz7D4bgRInmiabqyrYR6cbyTNd2RgL3zvdqAQAh+QQJAAABACwAAAAAIAEEAAACLoyPCbvpD6OctB7WrN68+w+GIoQB44lGZcq27gtza0xvc43n+v7c/O/7CYfERAEAIfkECQAAAQAsAAAAACABBAAAAi2Mj6nLzQChm7RaE+XdvPsPhuL4ZQCJTmbKtu4Lx8oqp3SN5/re3rzn+wmHsQIAIfkECQAAAQAsAAAAACABBAAAAjKMj6kH3QujnLQi96zCQPsPhuJIlgtnpikqsuoLx/KcuPS9YaON9/5P4wFnQk1xiEy+CgAh+QQJAAABACwAAAAAIAEEAAACNIyPqcvtBmJ8tNogZ836+g+G4kiWpsOdarqx6gvH8kxDWQ26Dwfg/g8MvnRCBrHBKyqXrwIAIfkECQAAAQAsAAAAACABBAAAAjkEgqnL7Q+jRKaeiYO9cucPhuJIkkaJptHGqZqFee5M1zZz3vrH1nIH2wmHREeuiEz0aL9VMAmNqgoAIfkECQAAAQAsAAAAACABBAAAAjmMj6mb4M6inFQ+WM8FOewOhuJIlubZXOg6faBbwexM1/ZtyDiqU3302wmHxFuw2DkylKkH8gllFQAAIfkECQAAAQAsAAAAACABBAAAAjiMj6nL7QtifLTKWc0FOewOhuJIluaJKl/qrJlLwexM1/bNyrfeXh2PCwqHRBSQdoT4Xsui83kqAAAh+QQJAAABACwAAAAAIAEEAAACPowNmcftD6OcUS36LMBH8+B94kiW5omF6MqClqmmLxe39o3nrqL3U/0BSoQQou+IPBqTuOVwRoNSnMyqFVMAACH5BAkAAAEALAAAAAAgAQQAAAI+jI+pywH/mpyUwVgvqEdzz4XiSJbmiSpgyjrX94brNLf2jed6rcsxxZMEF8Oe8YjsFZOqH80JhDaWzKp1UgAAIfkECQAAAQAsAAAAACABBAAAAj6Mj6nL7QtifFTJSS+oR/PgfeJIluaJpmSodlfFwi8Xt/aN5/pZqz00owUzw53xiEzyij4mUCL6MaTKqrVRAAAh+QQJAAABACwAAAAAIAEEAAACP4yPqcvt/4CUME1aL6hH8+B94kiW5ommqnWNIfRmLRev9o3n+g7OX90AOoQMIu+ITCpTxqIv8oRFh9Ol9YooAAAh+QQJAAABACwAAAAAIAEEAAACP4yPqcvtDxGYMx5aIwbW7P514kiW5ommqhJa7fNCsTOv9o3n+l43PYsR/YCUnfGITCoDQ2JGFgRFNdOl9XooAAAh+QQJAAABACwAAAAAIAEEAAACPoyPqcvtDxmYMx5aIwbWbPt14kiW5omm6hKCmEuJ7TOv9o3n+n69Xd0AOoQsH++ITCp3RImR9oQ0E9OllVcAACH5BAkAAAEALAAAAAAgAQQAAAI/jI+py+0PIZgzHlolBjZsHm3dSJbmiabqyoid+3wvHGPsjef6zi+0Rgn9HDJhsIdMKpe9IdEGPBqlNSrzmiwAACH5BAkAAAEALAAAAAAgAQQAAAI+jI+py+0PowGUylmBzPpyn13iSJbmiabq8oHVFroW/K72jef6nrT0DPFFhA8i74hMKm9GR5MV+3WG0aV1VwAAIfkECQAAAQAsAAAAACABBAAAAj6Mj6nL7Q+jApRKU23M4AZ+gd5IluaJpuopSu3zQrEzr/aN5/peN/2U8fyAlZ3xiEwqP8FQU/bcRGHTpXVVAAAh+QQJAAABACwAAAAAIAEEAAACPoyPqcvtD6MDlEpTbczgBi6B3kiW5ommKiqGmVt57TOv9o3n+n7U9LsBwjQQH++ITCpvxkZT8VxEEdOl1VMAACH5BAkAAAEALAAAAAAgAQQAAAI/jI+py+0PowSUSlMtzDpyMGXXSJbmiabqynCju8Ge/NDsjef6zh92LYoFZ0NgpYdMKpfIn8Op+FykxA7zeioAACH5BAkAAAEALAAAAAAgAQQAAAI9jI+py+0Pozyg1hnsjRrgPoHYSJbmiabqKUrt80KxM6/2jef6Xje98lsEE8Od8YhM2ooIZkbzgbqkymqpAAAh+QQJAAABACwAAAAAIAEEAAACPYyPqcvtD6NcoNYZ7I0a4D6B2EiW5omm6ilK7fNCsTOv9o3n+l43vfKjaELDnfGITCqDwKLMyYHCpMoqpAAAIfkECQAAAQAsAAAAACABBAAAAj+Mj6nL7Q+jfKDWGeyNGuAudR5GluaJpuqKgpMLwZwWyuyN5/rOGzZFm1k+wdivh0wql7djw6mALqQIEfP6KAAAIfkECQAAAQAsAAAAACABBAAAAj6Mj6nL7Q+jnKDWGeyNGuAugdhIluaJpioqhpprfS83r/aN5/qetHT828CEDx/viEwqc8ZizQkceoLTpVVRAAAh+QQJAAABACwAAAAAIAEEAAACPoyPqcvtD6OcB9g7L4Ya0J5p1EiW5ommKtp5UhuB4RaL643n+s4n8Ct7BGs0jq2HTCqXux+x2BgaoQ4pk1kAACH5BAkAAAEALAAAAAAgAQQAAAI9jI+py+0Po5wLWEsvjhpkPXXUSJbmiaYqKoYg90otfK32jef6rsz0BvEFY8Ma74hMKnfCR5PxbEQrxCWyAAAh+QQJAAABACwAAAAAIAEEAAACPYyPqcvtD6OcD1hLL44aZE1JXUiW5ommajpOLfRy4IrE9I3n+g7Pol8B9i46G++ITCqHmx9R9nQ2b8ZlpAAAIfkECQAAAQAsAAAAACABBAAAAj2Mj6nL7Q+jnBNYSy+OGmRNhSIHjuaJpmrafZfUVuVKP3GN5/qu3OT728BmvJyviEwqbUTIsfF0RJemqaMAACH5BAkAAAEALAAAAAAgAQQAAAI5jI+py+0Po5zUgIsnznCDinjgSJbmiabq6H1SG4mkvNb2jed6Ar+086sEd8Si8ZjrxYYLpo+DPBYAACH5BAkAAAEALAAAAAAgAQQAAAI5jI+py+0Po5xUgXspznGDCnZbSJbmiaaq42mjiK1lK9f2jefWK9GQr3sAg8Si8RgYCnnLGHKhfAYKACH5BAkAAAEALAAAAAAgAQQAAAI4jI+py+0Po5zUgXspznGDCoai5I3miaZqU04t9K7yHMT0jeei/fCMrwvCNsKi8Qj8ETvLo3MRKwAAIfkECQAAAQAsAAAAACABBAAAAjKMj6nL7Q+jnFSCeynOFW7QheJIluaJpsanberqvvJM1/YNY63+svgPDApxPktMVRzWCgAh+QQJAAABACwAAAAAIAEEAAACMoyPqcvtD6OctAaAMc3a+s9wAEiW5ommpbhx6tuw8EzXNixL+a3u/A8M/nwPovBjhBUAACH5BAkAAAEALAAAAAAgAQQAAAItjI+py+0Po5y0IoCxPVnvD4biSJbmCXZA2qHuC8fyHKtsRuf6zvel/QH6hpECACH5BAkAAAEALAAAAAAgAQQAAAItjI+py+0Po5y0MoCx3TBrDobiSJbm2Xko5wHrC8fyLLd0ZN/6zvdx7ksAg6ECACH5BAkAAAEALAAAAAAgAQQAAAIujI+py+0Po5y0QoCx3bzHrHniSJbm+YAAyraB6sbyTFdwjU93zve+uPsJXyBPAQAh+QQJAAABACwAAAAAIAEEAAACKIyPqcvtD6OctNoJcr68+w+G4kiWl7aZ6sq27gtLKBDX9o3n9qz3TAEAIfkECQAAAQAsAAAAACABBAAAAiiMj6nL7Q+jnLTaiyvYO/sPhuJIlibJdefKtu4Lx0oKyPaN53pL708BACH5BAUAAAEALAAAAAAgAQQAAAIojI+py+0Po5y02ouz3gZ4z4XiSJbmiZ4fmLbuC8eyuQLzjef6TtZJAQAh+QQFAAABACwAAAAAAQABAAACAkwBADs=); }")

            Dim js As New StringBuilder
            ' hide_after_seconds behaves the same as in akDialogShow: the box closes after that
            ' many seconds if the parsed value is positive.
            js.Append(crlf & "function akLoadingShow(message, hide_after_seconds) {")
            ' No click handler is attached here, so clicking the overlay leaves the box open.
            js.Append(crlf & "    var $overlay=$('<div/>').appendTo($('body')).addClass('akoverlay');")
            js.Append(crlf & "    var $loading=$('<div/>').appendTo($('body')).addClass('akloading')")
            js.Append(crlf & "                           .append($('<div class=""loading_wrapper""><div class=""loading_container""><div class=""loading_box"" /></div></div>'));")
            js.Append(crlf & "    $('.loading_box').html(message).addClass('loading_bg');")
            ' In non-strict code, a plain call like akLoadingShow(...) has this set to window,
            ' which makes akLoadingHide a global that other page code can call. Each call replaces
            ' it, so akLoadingHide removes only the most recently shown box.
            js.Append(crlf & "    this.akLoadingHide = function() { $overlay.remove(); $loading.remove(); }")
            ' The timer looks up akLoadingHide when it fires. If another box was shown in the
            ' meantime, the timer closes that newer box instead.
            js.Append(crlf & "    if (parseInt(hide_after_seconds)>0) window.setTimeout( function(){ akLoadingHide() }, hide_after_seconds * 1000);")
            ' This applies the same height cap as the dialog, for pages shown inside a frame.
            js.Append(crlf & "    if (window.innerHeight>top.window.innerHeight) $('.loading_wrapper').height(top.window.innerHeight);")
            js.Append(crlf & "}")

            Dim cssMin As String = CodeMinifier.MinifyStyleSheet(css.ToString)
            Dim jsMin As String = CodeMinifier.MinifyJavaScript(js.ToString)

            ' The key differs from the dialog's key, so both boxes' styles can be registered on
            ' one page.
            Styles.RegisterStyleBlock(cssMin, "key_css_loading_box_2016")
            Scripts. _
                RegisterBlockHeader(jsMin, "key_js_loading_box_2016")

        End Sub

        ''' <summary>
        ''' Shows a loading box with the encoded message. No timeout is passed, so
        ''' hide_after_seconds is undefined in the browser and no auto-hide timer starts.
        ''' </summary>
        Public Shared Sub ShowLoadingBox(message As String)

            ' The same encoding as the dialog keeps quotes, backslashes and line breaks from
            ' breaking the '{0}' literal.
            ReplaceMessageChars(message)

            ' For example, a message of "Please wait" gives $(function(){ akLoadingShow('Please
            ' wait'); });.
            Dim str As String = String.Format("$(function(){{ akLoadingShow('{0}'); }});", message)

            Dim currentPage As Page = DirectCast(HttpContext.Current.Handler, Page)
            ' The key comes from Common.NewGUID(12), matching ShowDialogBox's registration.
            ScriptManager.RegisterStartupScript(currentPage, currentPage.GetType(), Common.NewGUID(12), str, True)

        End Sub

    End Class

End Class
