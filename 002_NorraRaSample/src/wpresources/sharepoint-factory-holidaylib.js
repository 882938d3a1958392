/*
 * 祝日判定ライブラリ (国民の祝日に関する法律、現行法)
 */

// 春分日・秋分日 (1980 - 2099 年の近似式)
function HolidayLib_equinox( intYear, dblBase )
{
	return( Math.floor( dblBase + 0.242194 * ( intYear - 1980 ) - Math.floor( ( intYear - 1980 ) / 4 ) ) );
}

// 国民の祝日 (振替休日・国民の休日を除く)
function HolidayLib_isNationalHoliday( dtDate )
{
	var intYear = dtDate.getFullYear();
	var intDay = dtDate.getDate();
	var blnMonday = ( dtDate.getDay() == 1 );
	var intWeek = Math.floor( ( intDay - 1 ) / 7 ) + 1;		// 第何週の曜日か

	switch( dtDate.getMonth() + 1 )
	{
	case 1:	return( intDay == 1 || ( blnMonday && intWeek == 2 ) );		// 元日・成人の日
	case 2:	return( intDay == 11 || intDay == 23 );				// 建国記念の日・天皇誕生日
	case 3:	return( intDay == HolidayLib_equinox( intYear, 20.8431 ) );	// 春分の日
	case 4:	return( intDay == 29 );						// 昭和の日
	case 5:	return( intDay >= 3 && intDay <= 5 );				// 憲法記念日・みどりの日・こどもの日
	case 7:	return( blnMonday && intWeek == 3 );				// 海の日
	case 8:	return( intDay == 11 );						// 山の日
	case 9:	return( ( blnMonday && intWeek == 3 ) || intDay == HolidayLib_equinox( intYear, 23.2488 ) );	// 敬老の日・秋分の日
	case 10:	return( blnMonday && intWeek == 2 );				// スポーツの日
	case 11:	return( intDay == 3 || intDay == 23 );				// 文化の日・勤労感謝の日
	}
	return( false );
}

function HolidayLib_addDays( dtDate, intDays )
{
	return( new Date( dtDate.getFullYear(), dtDate.getMonth(), dtDate.getDate() + intDays ) );
}

// 休日 (国民の祝日・振替休日・国民の休日) ならば true
function HolidayLib_isHoliday( dtDate )
{
	if( HolidayLib_isNationalHoliday( dtDate ) )
	{
		return( true );
	}

	// 振替休日: 日曜日の祝日から祝日が続いた後の最初の日
	var dtPrev = HolidayLib_addDays( dtDate, -1 );
	while( HolidayLib_isNationalHoliday( dtPrev ) )
	{
		if( dtPrev.getDay() == 0 )
		{
			return( true );
		}
		dtPrev = HolidayLib_addDays( dtPrev, -1 );
	}

	// 国民の休日: 前日と翌日が国民の祝日である日
	return( HolidayLib_isNationalHoliday( HolidayLib_addDays( dtDate, -1 ) ) && HolidayLib_isNationalHoliday( HolidayLib_addDays( dtDate, 1 ) ) );
}
