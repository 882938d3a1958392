/*
 * 発車案内 Web パーツ スクリプト (NextTrain tbl 形式の時刻表を読み、次の列車を表示する)
 */

var TrainDepartures_gastrDays = new Array( "SUN", "MON", "TUE", "WED", "THU", "FRI", "SAT" );

// 時刻表データを読み込む: { marks: 種別・行先, sections: 曜日ごとの列車 }
function TrainDepartures_parse( strTimeTable )
{
	var objTable = { marks: {}, sections: new Array() };
	var objSection = null;
	var astrLines = strTimeTable.split( /\r?\n/ );
	var aobjMatch;

	for( var i = 0; i < astrLines.length; i++ )
	{
		var strLine = astrLines[i].replace( /^\s+|\s+$/g, "" );

		if( strLine == "" || strLine.charAt( 0 ) == "#" )
		{
			continue;		// 空行・タイトル・コメント
		}
		if( strLine.charAt( 0 ) == "[" )
		{
			objSection = { days: strLine, trains: new Array() };
			objTable.sections.push( objSection );
		}
		else if( ( aobjMatch = strLine.match( /^(\d+):(.*)$/ ) ) != null )
		{
			var astrTrains = aobjMatch[2].match( /\S+/g ) || new Array();
			for( var j = 0; objSection != null && j < astrTrains.length; j++ )
			{
				var aobjTrain = astrTrains[j].match( /^(\D*)(\d+)$/ );
				if( aobjTrain != null )
				{
					objSection.trains.push( { hour: parseInt( aobjMatch[1], 10 ), minute: parseInt( aobjTrain[2], 10 ), marks: aobjTrain[1] } );
				}
			}
		}
		else if( ( aobjMatch = strLine.match( /^(\S):([^;]*);?([^;]*);?(.*)$/ ) ) != null )
		{
			objTable.marks[aobjMatch[1]] = { name: aobjMatch[2], shortname: aobjMatch[3], color: aobjMatch[4] };
		}
	}
	return( objTable );
}

// 今日の列車: 祝日は [HOL]、それ以外は今日の曜日の節
function TrainDepartures_todayTrains( objTable, dtNow )
{
	var strDay = "[" + ( HolidayLib_isHoliday( dtNow ) ? "HOL" : TrainDepartures_gastrDays[dtNow.getDay()] ) + "]";

	for( var i = 0; i < objTable.sections.length; i++ )
	{
		if( objTable.sections[i].days.indexOf( strDay ) >= 0 )
		{
			return( objTable.sections[i].trains );
		}
	}
	return( new Array() );
}

// 現在時刻 + 余裕時間 以降に発車する列車を intCount 本まで (left: 出発までの残り分)
function TrainDepartures_nextTrains( objTable, dtNow, intMarginTime, intCount )
{
	var aobjTrains = TrainDepartures_todayTrains( objTable, dtNow );
	var aobjNext = new Array();
	var intNow = dtNow.getHours() * 60 + dtNow.getMinutes();

	for( var i = 0; i < aobjTrains.length && aobjNext.length < intCount; i++ )
	{
		var intLeft = aobjTrains[i].hour * 60 + aobjTrains[i].minute - intNow - intMarginTime;
		if( intLeft >= 0 )
		{
			aobjNext.push( { train: aobjTrains[i], left: intLeft } );
		}
	}
	return( aobjNext );
}

// 発車案内の html を作成する
function TrainDepartures_makeHtml( strTimeTable, intMarginTime, strDisplayStyle, strStationUrl, dtNow )
{
	var objTable = TrainDepartures_parse( strTimeTable );
	var aobjNext = TrainDepartures_nextTrains( objTable, dtNow, intMarginTime, 3 );
	var strHtml = "<table>";

	for( var i = 0; i < aobjNext.length; i++ )
	{
		var objTrain = aobjNext[i].train;
		var strMarks = "";
		for( var j = 0; j < objTrain.marks.length; j++ )
		{
			var objMark = objTable.marks[objTrain.marks.charAt( j )];
			if( objMark != null )
			{
				strMarks += "<span style=\"" + strDisplayStyle + ( objMark.color != "" ? "; color: " + objMark.color : "" ) + "\">" + objMark.name + "</span> ";
			}
		}
		strHtml += "<tr><td class=\"TrainTime\">" + objTrain.hour + ":" + ( objTrain.minute < 10 ? "0" : "" ) + objTrain.minute + "</td>" +
				   "<td>" + strMarks + "</td><td class=\"TrainLeft\">あと " + aobjNext[i].left + " 分</td></tr>";
	}
	if( aobjNext.length == 0 )
	{
		strHtml += "<tr><td class=\"TrainNone\">この後の列車はありません</td></tr>";
	}
	strHtml += "</table>";
	if( strStationUrl != "" )
	{
		strHtml += "<a href=\"" + strStationUrl + "\" target=\"_blank\">駅の時刻表</a>";
	}
	return( strHtml );
}

// 発車案内を表示し、1 分ごとに再表示する
function TrainDepartures_start( strId, strTimeTable, intMarginTime, strDisplayStyle, strStationUrl )
{
	var fncDraw = function()
	{
		document.getElementById( strId ).innerHTML = TrainDepartures_makeHtml( strTimeTable, intMarginTime, strDisplayStyle, strStationUrl, new Date() );
	};
	fncDraw();
	window.setInterval( fncDraw, 60000 );
}
