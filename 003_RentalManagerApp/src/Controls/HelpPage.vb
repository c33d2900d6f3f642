' Builds a scrollable help screen that fills its parent: a title, then one card per topic, taken
' from a two-column table of heading and body text. Each card wraps its body label to the card's
' current width and re-wraps whenever the card is resized.
Option Strict On
Option Explicit On

Namespace Controls
    Public NotInheritable Class HelpPage
        Inherits UserControl

        Public Sub New()
            ' Declaring a 96 DPI design baseline with Dpi mode makes the control rescale by the
            ' ratio of the actual screen DPI to 96.
            AutoScaleDimensions = New SizeF(96.0F, 96.0F)
            AutoScaleMode = AutoScaleMode.Dpi
            Dock = DockStyle.Fill
            AutoScroll = True
            Padding = New Padding(24)
            BackColor = UI.UiTheme.Canvas
            Dim stack = UI.UiTheme.Stack(0)
            stack.Controls.Add(UI.UiTheme.Label("사용 도움말", 21.0F, True))
            ' Each row is one topic: column 0 is the card heading and column 1 is its body. Adding
            ' a row adds a card.
            Dim items(,) As String = {
                {"첫 등록은 이 순서로", "고객 → 상품 → 실물 자산 또는 수량 재고 순서로 준비하세요. 상품은 모델·종류이고, 실물 자산은 실제 보유한 물건입니다."},
                {"상품과 자산을 구분해 주세요", "예: 카메라 A 모델을 상품으로 한 번 등록합니다. 같은 모델을 3대 보유했다면 실물 자산으로 3개 등록합니다. 의자처럼 수량만 관리할 물품은 상품의 수량 방식과 입고/차감을 사용하세요."},
                {"찾기와 수정", "Ctrl+K: 통합 검색 / Ctrl+F: 현재 목록 검색 / Ctrl+N: 신규 등록 / Enter: 선택한 자료 열기 / F5: 목록 새로고침 / Ctrl+S: 편집 내용 저장. 통합 검색은 고객·상품·자산·수량 재고를 대상으로 합니다."},
                {"서버 로그인과 매장 직원 계정", "서버 계정은 프로그램 이용 권한을 확인하고, 매장 직원 계정은 이 PC의 자료 접근과 작업 기록을 구분합니다. 비밀번호 변경 메뉴는 매장 직원 계정에 적용됩니다."},
                {"자료 보관과 백업", "보관은 삭제가 아닙니다. 보관 자료도 보기를 켜고 보관을 해제하면 다시 사용할 수 있습니다. 백업 파일은 PC 밖에도 별도로 보관하세요. 로컬 DB와 백업은 암호화되어 있지 않습니다."},
                {"예약부터 반납까지", "예약 관리에서 고객·기간·품목·단가를 입력하고 계약을 확정하세요. 계약 기간 내 전량 출고 후, 반납 관리에서 전량 반납합니다. 확정 전에는 예약을 수정할 수 있고 출고 전에는 사유와 함께 취소할 수 있습니다. 계약서 저장으로 인쇄용 HTML을 만듭니다."},
                {"결제와 미수금", "단기 계약은 출고 시 청구서를 만듭니다. 실제 입금 또는 결제를 확인한 뒤 수납을 등록하세요. 분할 수납이 가능하고 미수금을 넘는 금액은 차단합니다. 관리자만 사유와 함께 수납을 취소할 수 있으며 이력은 보존됩니다."},
                {"장기 렌탈 월 청구", "월 단가 × 수량 × 실제 사용일수 ÷ 해당 월 일수로 계산하며 원 단위 반올림합니다. 실제 출고일부터 예정 종료일 또는 실제 반납일 중 빠른 날까지 계산합니다. 지난 월 또는 전량 반납한 계약의 해당 월을 후불 청구합니다. 같은 계약·월은 중복 생성하지 않습니다. 연체·파손 추가 요금은 반납 시 직접 입력하세요."},
                {"업무 처리 범위", "계약별 여러 품목을 전량 출고·반납합니다. 부분 반납, 자동 연체료, 보증금·환불 정산, 세금계산서 및 외부 결제대행 연동은 제공하지 않습니다."}
            }
            For index As Integer = 0 To items.GetLength(0) - 1
                ' Declared inside the loop body, so each lambda below captures that iteration's
                ' own label rather than the last one.
                Dim capturedLabel As Label
                Dim card = UI.UiTheme.Card(22)
                card.Dock = DockStyle.Top
                card.AutoSize = True
                card.Margin = New Padding(0, 12, 0, 0)
                Dim inner = UI.UiTheme.Stack(0)
                inner.BackColor = Color.White
                inner.Controls.Add(UI.UiTheme.Label(items(index, 0), 12.0F, True))
                capturedLabel = UI.UiTheme.WrappedLabel(items(index, 1), 10.0F, False)
                ' The 1000 width caps line length until the first SizeChanged replaces it. A
                ' height of 0 leaves height unlimited, so the text wraps downward.
                capturedLabel.MaximumSize = New Size(1000, 0)
                capturedLabel.ForeColor = UI.UiTheme.Muted
                inner.Controls.Add(capturedLabel)
                card.Controls.Add(inner)
                ' The wrap width is the card width minus its horizontal padding minus 12, floored
                ' at 200. For example, a 600-wide card with 44 total padding gives 544, while a
                ' 240-wide card gives 184, which is raised to 200.
                AddHandler card.SizeChanged, Sub(sender, e) capturedLabel.MaximumSize = New Size(Math.Max(200, card.Width - card.Padding.Horizontal - 12), 0)
                stack.Controls.Add(card)
            Next
            Controls.Add(stack)
        End Sub
    End Class
End Namespace
